' Value-type bundle of search limits and shift amounts, each a Logit whose setter rejects Nothing,
' meaningless values and negatives before storing. The checks run in that order, so IsMeaningless
' and ToSingle are reached only on a non-Nothing value. A rejected value leaves the previous one
' in place. A default instance holds Nothing in every Logit field until each property is set, and
' copying the structure copies the Logit references, not the objects.
Namespace Renvivik
    <Serializable(), System.Runtime.InteropServices.ComVisible(False)>
    Public Structure ItemFindParameters


        ''' <summary>
        '''     Set to TRUE if this class should write to the journal during processing.
        ''' </summary>
        Public Property Verbose As Boolean
            Get
            End Get
            Set(value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' MaximumSearchRange is the one value that must be strictly positive; the other properties
        ''' accept 0.
        ''' </summary>
        Private _maximumSearchRange As Logit

        ''' <summary>
        '''     The initial maximum search range to consider an item as a viable
        '''     selection.
        ''' </summary>
        Public Property MaximumSearchRange As Logit
            Get
                Return _maximumSearchRange
            End Get
            Set(value As Logit)

                If value Is Nothing Then
                    Throw New Exception("value")
                End If

                '10/9/08

                If value.IsMeaningless Then
                    Throw New Exception("value Cannot be meaningless.")
                End If

                ' Because the test is <= 0, zero fails too: 0.5 is stored, while 0 and -0.1 throw.
                If value.ToSingle <= 0 Then
                    Throw New Exception("value Parameter " & value.ToString() & " The value cannot be negative.")
                End If

                _maximumSearchRange = value
            End Set
        End Property

        Private _maximumPassageSearchRange As Logit

        ''' <summary>
        ''' Unlike MaximumSearchRange, this accepts 0; only values below 0 throw.
        ''' </summary>
        Public Property MaximumPassageSearchRange As Logit
            Get

                Return _maximumPassageSearchRange

            End Get
            Set(value As Logit)

                If value Is Nothing Then

                    Throw New Exception("value")

                End If

                '10/9/08
                If value.IsMeaningless Then

                    Throw New Exception("value Cannot be meaningless.")

                End If

                If value.ToSingle < 0 Then

                    Throw New Exception("value Parameter " & value.ToString() & " The value cannot be negative.")
                End If

                _maximumPassageSearchRange = value

            End Set
        End Property

        ''' <summary>
        ''' The three shift properties use the same checks as MaximumPassageSearchRange, so a shift
        ''' of 0 is allowed.
        ''' </summary>
        Private _notInStandardsShift As Logit

        Public Property NotInStandardsShift As Logit
            Get
                Return _notInStandardsShift
            End Get
            Set(value As Logit)

                If value Is Nothing Then
                    Throw New Exception("value")
                End If

                '10/9/08
                If value.IsMeaningless Then
                    Throw New Exception("value Cannot be meaningless.")
                End If

                If value.ToSingle < 0 Then
                    Throw New Exception("value Parameter " & value.ToString() & " The value cannot be negative.")
                End If

                _notInStandardsShift = value
            End Set
        End Property

        Private _itemInPastTestShift As Logit

        Public Property ItemInPastTestShift As Logit
            Get
                Return _itemInPastTestShift
            End Get
            Set(value As Logit)

                If value Is Nothing Then
                    Throw New Exception("value")
                End If

                '10/9/08
                If value.IsMeaningless Then
                    Throw New Exception("value Cannot be meaningless.")
                End If

                If value.ToSingle < 0 Then

                    Throw New Exception("value Parameter " & value.ToString() & " The value cannot be negative.")
                End If

                _itemInPastTestShift = value
            End Set
        End Property

        Private _heavyItemUsageShift As Logit

        Public Property HeavyItemUsageShift As Logit
            Get
                Return _heavyItemUsageShift
            End Get
            Set(value As Logit)

                If value Is Nothing Then
                    Throw New Exception("value")
                End If

                '10/9/08
                If value.IsMeaningless Then

                    Throw New Exception("value Cannot be meaningless.")

                End If

                If value.ToSingle < 0 Then
                    Throw New Exception("value Parameter " & value.ToString() & " The value cannot be negative.")
                End If

                _heavyItemUsageShift = value
            End Set
        End Property


    End Structure
End Namespace
