' Holds the parameter rows for adaptive testlets as an ordered collection. It publishes the fixed
' list of column names a row source is expected to supply, and adds a lookup by testlet id beside
' the inherited positional access.
Imports System.Collections.ObjectModel
Namespace Renvivik

    <Serializable()>
    <System.Runtime.InteropServices.ComVisible(False)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class AdaptiveTestletParameterCollection
        Inherits Collection(Of AdaptiveTestletParameters)

        ''' <summary>
        ''' Order and spelling matter to anything that checks incoming columns against
        ''' ExpectedColumnNames, which hands out this same list instance.
        ''' </summary>
        Private columnNames As New List(Of String)(
        {"AdaptiveTestletId", "AdaptiveItemPoolId", "TestletName", "DesiredStandardError", "DesiredTestStandardError",
         "RandomItems", "ProficiencyRandomRadius", "EasierItems", "EasierProficiencyShift",
         "MinimumNumberOfItems", "MinimumNumberOfPassageItems",
         "MaximumNumberOfItems",
         "TimeLimit",
         "ProficiencyShiftWhenCorrect", "ProficiencyShiftWhenIncorrect",
         "MaximumSearchRange", "MaximumPassageSearchRange",
         "NotInStandardsShift", "ItemInPastTestShift", "PassageInPastTestShift",
         "HeavyItemUsageShift",
         "TrialItemProbability", "MaximumTrialItems",
         "ExistingPassageTrialItemProbability", "MaximumExistingPassageTrialItems"})

        Public ReadOnly Property ExpectedColumnNames As IEnumerable(Of String)
            Get
                Return columnNames
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for a null id or when no row has that id, and SingleOrDefault throws if
        ''' two rows share the id. A plain Integer argument binds to the inherited positional
        ''' indexer instead, so pass an Integer? to search by id.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(testletId As Integer?) As AdaptiveTestletParameters
            Get
                If Not testletId.HasValue Then Return Nothing
                Return Items.Where(Function(p) p.AdaptiveTestletId = testletId).SingleOrDefault()
            End Get
        End Property

    End Class

End Namespace
