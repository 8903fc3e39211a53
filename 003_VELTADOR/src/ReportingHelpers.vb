' Supplies two non-generic comparers that order reporting groups by ReportID, ignoring case under
' ordinal rules, and reporting items by their Key's own CompareTo.
Imports System.Collections

Friend Class ReportingGroupSort
	Implements IComparer


	Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
		Return String.Compare(DirectCast(x, Report.ReportingGroupType).ReportID, DirectCast(y, Report.ReportingGroupType).ReportID, StringComparison.OrdinalIgnoreCase)
	End Function
End Class

Friend Class ReportingItemSort
	Implements IComparer


	Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
		' DirectCast throws unless both arguments are ReportingItemType.
		Return DirectCast(x, Report.ReportingItemType).Key.CompareTo(DirectCast(y, Report.ReportingItemType).Key)
	End Function
End Class
