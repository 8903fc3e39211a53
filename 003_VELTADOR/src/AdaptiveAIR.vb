' Chooses the next item set for an adaptive test and keeps the pool data that choice depends on.
' The constructor loads lookup grids, weight tables, strands, item classes, first-item candidates
' and pretest sets. It reads them from a byte buffer in the ASP.NET cache or from a stored
' procedure, and SaveToCache writes them back in the same field order that InitializeFromCache
' reads. SelectNext reads the test and result XML, builds per-strand targets through GetWeight,
' GetBstar and CalculatePhiStar, and ranks classes and sets with the comparer classes. It then
' records exclusions, pretest state and strand totals in the result XML. Every strand-indexed
' array shares the position order of _Strands.
Imports System.Xml
Imports VELTADOR.Storage.VELTADORUtility

''' <summary>
''' One instance serves one program, form and language. Its arrays are filled once in the
''' constructor and SelectNext then reads them. SelectNext adds its DValue, ActiveStrands and
''' PhistarMprime totals onto the class entries and writes BstarValue into the item set arrays, so
''' these values build up over every call on the instance.
''' </summary>
Public Class AdaptiveAIR

#Region "Unique Declarations"

    ''' <summary>
    ''' Locates an item set as _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex), so
    ''' _InitialItemSets stores positions rather than copies of sets.
    ''' </summary>
    Private Structure ItemSetIndecies
        Dim ItemClassIndex As Integer
        Dim ItemSetIndex As Integer
    End Structure

    ''' <summary>
    ''' A pretest set read from tables 10 and 11. Key identifies the set and ItemKey is checked
    ''' against the enemy list. ItemCount is how many items the set adds, which drives both the sort
    ''' order and the PretestMin budget.
    ''' </summary>
    Private Structure PretestItemSet
        Dim Key As Long
        Dim ItemKey As Long
        Dim ItemCount As Integer
    End Structure

    ''' <summary>
    ''' Per-class, per-strand entry. Count is the number of the class's items in that strand, read
    ''' from table 6, and DValue is the priority SelectNext computes from the strand's unmet minimum
    ''' and remaining maximum.
    ''' </summary>
    Private Structure StrandCount
        Dim Strand As Long
        Dim Count As Integer
        Dim DValue As Integer
    End Structure

    ''' <summary>
    ''' Difficulty of an item set on one strand. DifficultySet is False for strands the set has no
    ''' row for, and only entries with the flag set enter the Bstar distance or are written to the
    ''' cache buffer.
    ''' </summary>
    Private Structure StrandDifficulty
        Dim Strand As Long
        Dim Difficulty As Decimal
        Dim DifficultySet As Boolean
    End Structure

    ''' <summary>
    ''' One selectable set in a class, with StrandDifficulties in _Strands order. BstarValue is
    ''' scratch space filled during SelectNext with the count-weighted distance from the strand
    ''' targets; lower means closer.
    ''' </summary>
    Private Structure ItemSet
        Dim Key As Long
        Dim ItemKey As Long
        Dim StrandDifficulties() As StrandDifficulty
        Dim ItemClassIndex As Integer
        Dim BstarValue As Decimal
    End Structure

    ''' <summary>
    ''' A group of item sets that share strand counts. ItemCount is the sum of the StrandCounts
    ''' counts. DValue, ActiveStrands and PhistarMprime start at zero on load and are built up by
    ''' SelectNext.
    ''' </summary>
    Private Structure ItemClass
        Dim ClassID As Long
        Dim StrandCounts() As StrandCount
        Dim ItemSets() As ItemSet
        Dim DValue As Double
        Dim ActiveStrands As Integer
        Dim PhistarMprime As Double
        Dim ItemCount As Integer
        Dim HasAllEnemies As Boolean
    End Structure

    ''' <summary>
    ''' Orders classes by DValue descending, then by PhistarMprime descending when DValue is equal,
    ''' so classes most needed for strand minimums come first. Among equal DValue, a NaN
    ''' PhistarMprime sorts ahead of any number.
    ''' </summary>
    Friend Class PhistarMPrimeItemClassSort
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim DValueX As Double = CType(x, ItemClass).DValue
            Dim DValueY As Double = CType(y, ItemClass).DValue
            Dim PhistarMprimeX As Double = CType(x, ItemClass).PhistarMprime
            Dim PhistarMprimeY As Double = CType(y, ItemClass).PhistarMprime

            If DValueX = DValueY Then
                If Double.IsNaN(PhistarMprimeX) AndAlso Double.IsNaN(PhistarMprimeY) Then
                    Return 0
                ElseIf Double.IsNaN(PhistarMprimeX) Then
                    Return -1
                ElseIf Double.IsNaN(PhistarMprimeY) Then
                    Return 1
                Else
                    ' Taking the sign of Y minus X puts the larger value first: for x = 0.3 and y
                    ' = 0.5, Sign(0.2) = 1 places x after y.
                    Return Math.Sign(PhistarMprimeY - PhistarMprimeX)
                End If
            Else
                Return Math.Sign(DValueY - DValueX)
            End If
        End Function

    End Class

    ''' <summary>
    ''' Orders item sets by BstarValue ascending, so the set closest to the strand targets comes
    ''' first. The Decimal value is widened to Double, and a NaN would sort first.
    ''' </summary>
    Friend Class BstarItemSetSort
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim BstarX As Double = CType(x, ItemSet).BstarValue
            Dim BstarY As Double = CType(y, ItemSet).BstarValue

            If Double.IsNaN(BstarX) AndAlso Double.IsNaN(BstarY) Then
                Return 0
            ElseIf Double.IsNaN(BstarX) Then
                Return -1
            ElseIf Double.IsNaN(BstarY) Then
                Return 1
            Else
                Return Math.Sign(BstarX - BstarY)
            End If
        End Function

    End Class

    ''' <summary>
    ''' Orders pretest sets by ItemCount ascending, then by Key. Any prefix of the sorted list then
    ''' holds every set up to a given size, which the pretest loop in SelectNext relies on.
    ''' </summary>
    Friend Class PretestItemSetSort
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim ObjX = CType(x, PretestItemSet)
            Dim ObjY = CType(y, PretestItemSet)

            If ObjX.ItemCount = ObjY.ItemCount Then
                Return Math.Sign(ObjX.Key - ObjY.Key)
            Else
                Return Math.Sign(ObjX.ItemCount - ObjY.ItemCount)
            End If
        End Function

    End Class

#End Region


#Region "Private Variables"

    ''' <summary>
    ''' _Gamma, _Theta and _Thetak are the axis values of the _Bstar grid. FindClosestIndexValue
    ''' binary-searches them, so each must be sorted ascending.
    ''' </summary>
    Private _Gamma() As Decimal
    Private _Theta() As Decimal
    Private _Thetak() As Decimal
    ''' <summary>
    ''' Bstar lookup grid indexed (gamma, theta, thetak), filled from table 3 in gamma-major order
    ''' with thetak varying fastest.
    ''' </summary>
    Private _Bstar(,,) As Decimal
    ''' <summary>
    ''' Strand IDs from table 7. A strand's position here is the index used in every StrandCounts
    ''' and StrandDifficulties array and in the StrandDataArray that SelectNext builds.
    ''' </summary>
    Private _Strands() As Long
    ''' <summary>
    ''' Information values paired by position with _InformationWeight. GetWeight interpolates
    ''' between neighbouring entries, so the values must be ascending.
    ''' </summary>
    Private _Information() As Decimal
    Private _InformationWeight() As Decimal
    ''' <summary>
    ''' Lambda values paired by position with _LambdaWeight. They are interpolated the same way as
    ''' the information table and must also be ascending.
    ''' </summary>
    Private _Lambda() As Decimal
    Private _LambdaWeight() As Decimal

    ''' <summary>
    ''' Item classes in the order they first appear in table 6; both ItemSetIndecies.ItemClassIndex
    ''' and ItemSet.ItemClassIndex point into this array.
    ''' </summary>
    Private _ItemClasses() As ItemClass
    ''' <summary>
    ''' Pretest sets from table 10 followed by table 11; _PretestItemSetCount is their filled
    ''' length.
    ''' </summary>
    Private _PretestItemSets() As PretestItemSet
    Private _PretestItemSetCount As Integer = 0
    ''' <summary>
    ''' Positions of item sets whose difficulty lies within the inclusive minimum and maximum
    ''' difficulty bounds; SelectNext draws the first item from these. Only the first
    ''' _InitialItemSetCount entries are used.
    ''' </summary>
    Private _InitialItemSets() As ItemSetIndecies
    Private _InitialItemSetCount As Integer = 0

    ''' <summary>
    ''' Guards InitializeData so the load runs once per instance.
    ''' </summary>
    Private _DataInitialized As Boolean = False
    ''' <summary>
    ''' Largest ItemCount of any class. SelectNext subtracts it from the pretest window length when
    ''' it works out the chance of inserting a pretest.
    ''' </summary>
    Private _LargestItemCount As Integer = 1
    Private _ProgramID As Long
    Private _FormName As String
    Private _FormID As Long
    Private _Language As String
    Private _ConnectionString As String
    Private _IgnoreCache As Boolean
    ''' <summary>
    ''' Inclusive bounds that an item set's difficulty value must fall within for the set to become
    ''' a first-item candidate.
    ''' </summary>
    Private _MinimumDifficulty As Decimal
    Private _MaximumDifficulty As Decimal

#End Region


#Region "Constructor"

    ''' <summary>
    ''' Stores the settings and loads the pool at once, so constructing an instance may query the
    ''' database and take the per-key lock in InitializeData.
    ''' </summary>
    Public Sub New(ByVal ProgramID As Long, ByVal FormName As String, ByVal FormID As Long, ByVal ConnectionString As String, ByVal IgnoreCache As Boolean, ByVal MinimumDifficulty As Decimal, ByVal MaximumDifficulty As Decimal, ByVal Language As String)
        _ProgramID = ProgramID
        _FormName = FormName
        _FormID = FormID
        _ConnectionString = ConnectionString
        _IgnoreCache = IgnoreCache
        _MinimumDifficulty = MinimumDifficulty
        _MaximumDifficulty = MaximumDifficulty
        _Language = Language

        InitializeData()
    End Sub

#End Region


#Region "Private Methods"


    ''' <summary>
    ''' Rebuilds every array from the cached byte buffer and returns True. It returns False when
    ''' there is no HTTP context, no cache, or no entry under the key. Reads follow the exact order
    ''' SaveToCache writes: ten counts, the grid, the information and lambda pairs, strands, classes
    ''' with their sets, initial positions, then pretest sets.
    ''' </summary>
    Private Function InitializeFromCache() As Boolean
        Dim Cache As Web.Caching.Cache = Nothing
        ' This key must stay identical to the ones built in SaveToCache and InitializeData. All
        ' three join program ID, form name, the AIRADAPTIVE tag and language with '|' and
        ' upper-case the result.
        Dim Key As String = String.Format("{0}|{1}|{2}|{3}", _ProgramID.ToString, _FormName, "AIRADAPTIVE", _Language).ToUpperInvariant

        If Web.HttpContext.Current IsNot Nothing Then Cache = Web.HttpContext.Current.Cache

        If Cache IsNot Nothing Then
            Dim CachedObject = Cache.Item(Key)

            If CachedObject IsNot Nothing Then
                Dim MB As BRIDATOR.Data.ManagedBuffer
                Dim SerializationVersion As Integer = 0
                Dim GammaCount As Integer = 0
                Dim ThetaCount As Integer = 0
                Dim ThetakCount As Integer = 0
                Dim InformationCount As Integer = 0
                Dim LambdaCount As Integer = 0
                Dim ItemClassCount As Integer = 0
                Dim StrandCount As Integer = 0

                MB = BRIDATOR.Data.BufferManagement.OpenBuffer(CType(CachedObject, Byte()))
                ' The version decides how decimals were written: as Decimal from version 2 up, or
                ' as Double below that, in which case they are converted back to Decimal.
                SerializationVersion = BRIDATOR.Data.BufferManagement.GetLong(MB)
                ' Reset before the classes are read, so the maximum taken below covers only the
                ' cached classes.
                _LargestItemCount = 0
                GammaCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                ThetaCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                ThetakCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                InformationCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                LambdaCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                ItemClassCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                StrandCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                _InitialItemSetCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                _PretestItemSetCount = BRIDATOR.Data.BufferManagement.GetLong(MB)

                ' A count of zero gives ReDim x(-1), which is an empty array.
                ReDim _Gamma(GammaCount - 1)
                ReDim _Theta(ThetaCount - 1)
                ReDim _Thetak(ThetakCount - 1)
                ReDim _Information(InformationCount - 1)
                ReDim _InformationWeight(InformationCount - 1)
                ReDim _Lambda(LambdaCount - 1)
                ReDim _LambdaWeight(LambdaCount - 1)
                ReDim _Bstar(GammaCount - 1, ThetaCount - 1, ThetakCount - 1)
                ReDim _ItemClasses(ItemClassCount - 1)
                ReDim _Strands(StrandCount - 1)
                ReDim _InitialItemSets(_InitialItemSetCount - 1)
                ReDim _PretestItemSets(_PretestItemSetCount - 1)

                ' The buffer repeats every theta and thetak value once per grid cell, so _Theta
                ' and _Thetak are rewritten with the same values on each pass and only the Bstar
                ' reads differ. For 2 gammas, 3 thetas and 4 thetaks, that is 2 gamma values, 6
                ' theta values and 24 pairs of thetak and Bstar.
                For SelectorGamma As Integer = 0 To GammaCount - 1
                    If SerializationVersion >= 2 Then
                        _Gamma(SelectorGamma) = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                        For SelectorTheta As Integer = 0 To ThetaCount - 1
                            _Theta(SelectorTheta) = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                            For SelectorThetak As Integer = 0 To ThetakCount - 1
                                _Thetak(SelectorThetak) = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                                _Bstar(SelectorGamma, SelectorTheta, SelectorThetak) = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                            Next
                        Next
                    Else
                        _Gamma(SelectorGamma) = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                        For SelectorTheta As Integer = 0 To ThetaCount - 1
                            _Theta(SelectorTheta) = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                            For SelectorThetak As Integer = 0 To ThetakCount - 1
                                _Thetak(SelectorThetak) = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                                _Bstar(SelectorGamma, SelectorTheta, SelectorThetak) = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                            Next
                        Next
                    End If
                Next

                For SelectorInformation As Integer = 0 To InformationCount - 1
                    If SerializationVersion >= 2 Then
                        _Information(SelectorInformation) = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                        _InformationWeight(SelectorInformation) = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                    Else
                        _Information(SelectorInformation) = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                        _InformationWeight(SelectorInformation) = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                    End If
                Next

                For SelectorLambda As Integer = 0 To LambdaCount - 1
                    If SerializationVersion >= 2 Then
                        _Lambda(SelectorLambda) = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                        _LambdaWeight(SelectorLambda) = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                    Else
                        _Lambda(SelectorLambda) = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                        _LambdaWeight(SelectorLambda) = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                    End If
                Next

                For SelectorStrand As Integer = 0 To StrandCount - 1
                    _Strands(SelectorStrand) = BRIDATOR.Data.BufferManagement.GetLong64(MB)
                Next

                ' The derived class totals are reset to zero, and ItemCount is rebuilt by summing
                ' the strand counts rather than being read from the buffer.
                For SelectorClass As Integer = 0 To ItemClassCount - 1
                    Dim ItemSetCount As Integer

                    _ItemClasses(SelectorClass).ClassID = BRIDATOR.Data.BufferManagement.GetLong64(MB)
                    _ItemClasses(SelectorClass).DValue = 0
                    _ItemClasses(SelectorClass).ActiveStrands = 0
                    _ItemClasses(SelectorClass).PhistarMprime = 0
                    _ItemClasses(SelectorClass).ItemCount = 0
                    _ItemClasses(SelectorClass).HasAllEnemies = False
                    ReDim _ItemClasses(SelectorClass).StrandCounts(StrandCount - 1)

                    For SelectorStrand As Integer = 0 To StrandCount - 1
                        ' Strand IDs are not stored per class; each one is taken from _Strands by
                        ' position.
                        _ItemClasses(SelectorClass).StrandCounts(SelectorStrand).Strand = _Strands(SelectorStrand)
                        _ItemClasses(SelectorClass).StrandCounts(SelectorStrand).Count = BRIDATOR.Data.BufferManagement.GetLong(MB)
                        _ItemClasses(SelectorClass).ItemCount += _ItemClasses(SelectorClass).StrandCounts(SelectorStrand).Count
                        _ItemClasses(SelectorClass).StrandCounts(SelectorStrand).DValue = 0
                    Next

                    If _ItemClasses(SelectorClass).ItemCount > _LargestItemCount Then _LargestItemCount = _ItemClasses(SelectorClass).ItemCount

                    ItemSetCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                    ' An ItemSetCount of zero gives an empty ItemSets array.
                    ReDim _ItemClasses(SelectorClass).ItemSets(ItemSetCount - 1)

                    For SelectorItemSet As Integer = 0 To ItemSetCount - 1
                        _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).Key = BRIDATOR.Data.BufferManagement.GetLong64(MB)
                        _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).ItemKey = BRIDATOR.Data.BufferManagement.GetLong64(MB)
                        ' ItemClassIndex is not in the buffer, so it is restored from the loop
                        ' position.
                        _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).ItemClassIndex = SelectorClass
                        ReDim _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(StrandCount - 1)

                        For SelectorStrand As Integer = 0 To StrandCount - 1
                            _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(SelectorStrand).Strand = _Strands(SelectorStrand)
                            _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(SelectorStrand).DifficultySet = BRIDATOR.Data.BufferManagement.GetBoolean(MB)

                            ' A difficulty value follows in the buffer only when its DifficultySet
                            ' flag is True, matching the conditional write in SaveToCache.
                            If _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(SelectorStrand).DifficultySet Then
                                If SerializationVersion >= 2 Then
                                    _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(SelectorStrand).Difficulty = BRIDATOR.Data.BufferManagement.GetDecimal(MB)
                                Else
                                    _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(SelectorStrand).Difficulty = CType(BRIDATOR.Data.BufferManagement.GetDouble(MB), Decimal)
                                End If
                            End If
                        Next

                    Next
                Next

                ' Position pairs are stored as read and point into _ItemClasses as rebuilt above,
                ' so the class and set order must match what the writer saw.
                If _InitialItemSetCount > 0 Then
                    For Selector As Integer = 0 To _InitialItemSetCount - 1
                        _InitialItemSets(Selector).ItemClassIndex = BRIDATOR.Data.BufferManagement.GetLong(MB)
                        _InitialItemSets(Selector).ItemSetIndex = BRIDATOR.Data.BufferManagement.GetLong(MB)
                    Next
                End If

                If _PretestItemSetCount > 0 Then
                    For Selector As Integer = 0 To _PretestItemSetCount - 1
                        _PretestItemSets(Selector).Key = BRIDATOR.Data.BufferManagement.GetLong64(MB)
                        _PretestItemSets(Selector).ItemKey = BRIDATOR.Data.BufferManagement.GetLong64(MB)
                        _PretestItemSets(Selector).ItemCount = BRIDATOR.Data.BufferManagement.GetLong(MB)
                    Next
                End If

                BRIDATOR.Data.BufferManagement.CloseBuffer(MB)

                ' Set only after the whole buffer has been read, so a read that throws part-way
                ' leaves the instance unloaded.
                _DataInitialized = True

                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Serializes the loaded arrays into a byte buffer and inserts it into the ASP.NET cache, doing
    ''' nothing when there is no HTTP context. Values are always written as Decimal and the header
    ''' carries CacheSerializationVersion, so InitializeFromCache takes its Decimal path.
    ''' </summary>
    Private Sub SaveToCache()
        Dim Cache As Web.Caching.Cache = Nothing
        Dim Key As String = (_ProgramID.ToString & "|" & _FormName & "|AIRADAPTIVE|" & _Language).ToUpperInvariant

        If Web.HttpContext.Current IsNot Nothing Then Cache = Web.HttpContext.Current.Cache

        If Cache IsNot Nothing Then
            Dim MB As BRIDATOR.Data.ManagedBuffer
            Dim Buffer() As Byte = Nothing
            Dim SerializationVersion As Integer = CacheSerializationVersion
            Dim GammaCount As Integer = _Gamma.Length
            Dim ThetaCount As Integer = _Theta.Length
            Dim ThetakCount As Integer = _Thetak.Length
            Dim InformationCount As Integer = _Information.Length
            Dim LambdaCount As Integer = _Lambda.Length
            Dim ItemClassCount As Integer = _ItemClasses.Length
            Dim StrandCount As Integer = _Strands.Length

            MB = BRIDATOR.Data.BufferManagement.OpenBuffer(Buffer)
            ' Ten Long counts form the header, and InitializeFromCache sizes every array from them
            ' before reading any values.
            BRIDATOR.Data.BufferManagement.PutLong(MB, SerializationVersion)
            BRIDATOR.Data.BufferManagement.PutLong(MB, GammaCount)
            BRIDATOR.Data.BufferManagement.PutLong(MB, ThetaCount)
            BRIDATOR.Data.BufferManagement.PutLong(MB, ThetakCount)
            BRIDATOR.Data.BufferManagement.PutLong(MB, InformationCount)
            BRIDATOR.Data.BufferManagement.PutLong(MB, LambdaCount)
            BRIDATOR.Data.BufferManagement.PutLong(MB, ItemClassCount)
            BRIDATOR.Data.BufferManagement.PutLong(MB, StrandCount)
            BRIDATOR.Data.BufferManagement.PutLong(MB, _InitialItemSetCount)
            BRIDATOR.Data.BufferManagement.PutLong(MB, _PretestItemSetCount)

            ' Each grid cell is written with its gamma, theta and thetak alongside the Bstar, so
            ' axis values repeat. The reader depends on this exact nesting.
            For SelectorGamma As Integer = 0 To GammaCount - 1
                BRIDATOR.Data.BufferManagement.PutDecimal(MB, _Gamma(SelectorGamma))
                For SelectorTheta As Integer = 0 To ThetaCount - 1
                    BRIDATOR.Data.BufferManagement.PutDecimal(MB, _Theta(SelectorTheta))
                    For SelectorThetak As Integer = 0 To ThetakCount - 1
                        BRIDATOR.Data.BufferManagement.PutDecimal(MB, _Thetak(SelectorThetak))
                        BRIDATOR.Data.BufferManagement.PutDecimal(MB, _Bstar(SelectorGamma, SelectorTheta, SelectorThetak))
                    Next
                Next
            Next

            For SelectorInformation As Integer = 0 To InformationCount - 1
                BRIDATOR.Data.BufferManagement.PutDecimal(MB, _Information(SelectorInformation))
                BRIDATOR.Data.BufferManagement.PutDecimal(MB, _InformationWeight(SelectorInformation))
            Next

            For SelectorLambda As Integer = 0 To LambdaCount - 1
                BRIDATOR.Data.BufferManagement.PutDecimal(MB, _Lambda(SelectorLambda))
                BRIDATOR.Data.BufferManagement.PutDecimal(MB, _LambdaWeight(SelectorLambda))
            Next

            For SelectorStrand As Integer = 0 To StrandCount - 1
                BRIDATOR.Data.BufferManagement.PutLong64(MB, _Strands(SelectorStrand))
            Next

            ' Per class, only ClassID, the strand counts and the item sets are written. DValue,
            ' ActiveStrands, PhistarMprime and ItemCount are rebuilt or zeroed on read.
            For SelectorClass As Integer = 0 To ItemClassCount - 1
                Dim ItemSetCount As Integer
                BRIDATOR.Data.BufferManagement.PutLong64(MB, _ItemClasses(SelectorClass).ClassID)

                For SelectorStrand As Integer = 0 To StrandCount - 1
                    BRIDATOR.Data.BufferManagement.PutLong(MB, _ItemClasses(SelectorClass).StrandCounts(SelectorStrand).Count)
                Next

                ItemSetCount = _ItemClasses(SelectorClass).ItemSets.Length
                BRIDATOR.Data.BufferManagement.PutLong(MB, ItemSetCount)

                For SelectorItemSet As Integer = 0 To ItemSetCount - 1
                    BRIDATOR.Data.BufferManagement.PutLong64(MB, _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).Key)
                    BRIDATOR.Data.BufferManagement.PutLong64(MB, _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).ItemKey)
                    For SelectorStrand As Integer = 0 To StrandCount - 1
                        BRIDATOR.Data.BufferManagement.PutBoolean(MB, _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(SelectorStrand).DifficultySet)
                        ' A difficulty is written only for strands that have one, and the boolean
                        ' flag before it tells the reader whether to read a value.
                        If _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(SelectorStrand).DifficultySet Then BRIDATOR.Data.BufferManagement.PutDecimal(MB, _ItemClasses(SelectorClass).ItemSets(SelectorItemSet).StrandDifficulties(SelectorStrand).Difficulty)
                    Next
                Next
            Next

            If _InitialItemSetCount > 0 Then
                For Selector As Integer = 0 To _InitialItemSetCount - 1
                    BRIDATOR.Data.BufferManagement.PutLong(MB, _InitialItemSets(Selector).ItemClassIndex)
                    BRIDATOR.Data.BufferManagement.PutLong(MB, _InitialItemSets(Selector).ItemSetIndex)
                Next
            End If

            If _PretestItemSetCount > 0 Then
                For Selector As Integer = 0 To _PretestItemSetCount - 1
                    BRIDATOR.Data.BufferManagement.PutLong64(MB, _PretestItemSets(Selector).Key)
                    BRIDATOR.Data.BufferManagement.PutLong64(MB, _PretestItemSets(Selector).ItemKey)
                    BRIDATOR.Data.BufferManagement.PutLong(MB, _PretestItemSets(Selector).ItemCount)
                Next
            End If

            Buffer = BRIDATOR.Data.BufferManagement.GetBuffer(MB)
            BRIDATOR.Data.BufferManagement.CloseBuffer(MB)
            ' The entry depends on the file at the executing assembly's location, so replacing
            ' that file evicts it. It also expires after GetSlidingExpiration milliseconds without
            ' access, is marked NotRemovable under memory pressure, and reports its removal to
            ' Utility.RemovedCallback.
            Cache.Insert(Key, Buffer,
                              New Web.Caching.CacheDependency(New String() {GetAssemblyLocation(System.Reflection.Assembly.GetExecutingAssembly)}),
                              Web.Caching.Cache.NoAbsoluteExpiration,
                              TimeSpan.FromMilliseconds(GetSlidingExpiration()),
                              Web.Caching.CacheItemPriority.NotRemovable,
                              AddressOf Utility.RemovedCallback)
        End If
    End Sub

    ''' <summary>
    ''' Loads the pool once per instance. Unless IgnoreCache is set, it tries the cache, then takes
    ''' a lock for the cache key and tries again. Concurrent constructors for the same form
    ''' therefore wait while one queries the database, and the rest find the new buffer. With
    ''' IgnoreCache it always queries and never saves to the cache.
    ''' </summary>
    Private Sub InitializeData()
        If Not _DataInitialized Then
            If _IgnoreCache OrElse Not InitializeFromCache() Then
                Dim CacheKey As String = (_ProgramID.ToString & "|" & _FormName & "|AIRADAPTIVE|" & _Language).ToUpperInvariant

                SyncLock Utility.GetLockObject(CacheKey)
                    If _IgnoreCache OrElse Not InitializeFromCache() Then

                        ' The size given for the Language parameter is the string's own length.
                        Dim Params() As SqlClient.SqlParameter = {BRIDATOR.Data.SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, _FormID), BRIDATOR.Data.SqlHelper.MakeParam("@Language", SqlDbType.VarChar, _Language.Length, _Language)}
                        Dim DS As DataSet = BRIDATOR.Data.SqlHelper.ExecuteDataset(_ConnectionString, CommandType.StoredProcedure, "dbo.VELTADOR_Adaptive_GetSelectionData_02", Params)

                        ' The procedure must return at least 12 result sets. When fewer come back,
                        ' nothing is filled here, though the instance is still marked loaded
                        ' below.
                        If (DS.Tables.Count >= 12) Then
                            Dim GammaCount As Integer = DS.Tables(0).Rows.Count
                            Dim ThetaCount As Integer = DS.Tables(1).Rows.Count
                            Dim ThetakCount As Integer = DS.Tables(2).Rows.Count
                            Dim InformationCount As Integer = DS.Tables(4).Rows.Count
                            Dim LambdaCount As Integer = DS.Tables(5).Rows.Count
                            Dim StrandCount As Integer = DS.Tables(7).Rows.Count
                            ' Rows in tables 8 and 9 set an upper bound on the number of
                            ' first-item candidates, since each row adds at most one; the array is
                            ' trimmed to _InitialItemSetCount afterwards.
                            Dim InitialItemCount As Integer = DS.Tables(8).Rows.Count + DS.Tables(9).Rows.Count
                            Dim Selector As Integer = 0

                            _PretestItemSetCount = DS.Tables(10).Rows.Count + DS.Tables(11).Rows.Count
                            _InitialItemSetCount = 0
                            _LargestItemCount = 0

                            ReDim _Gamma(GammaCount - 1)
                            ReDim _Theta(ThetaCount - 1)
                            ReDim _Thetak(ThetakCount - 1)
                            ReDim _Information(InformationCount - 1)
                            ReDim _InformationWeight(InformationCount - 1)
                            ReDim _Lambda(LambdaCount - 1)
                            ReDim _LambdaWeight(LambdaCount - 1)
                            ReDim _Bstar(GammaCount - 1, ThetaCount - 1, ThetakCount - 1)
                            ReDim _Strands(StrandCount - 1)
                            ReDim _InitialItemSets(InitialItemCount - 1)
                            ReDim _PretestItemSets(_PretestItemSetCount - 1)

                            Selector = 0
                            For Each Row As DataRow In DS.Tables(0).Rows
                                _Gamma(Selector) = Convert.ToDecimal(Row(0))
                                Selector += 1
                            Next

                            Selector = 0
                            For Each Row As DataRow In DS.Tables(1).Rows
                                _Theta(Selector) = Convert.ToDecimal(Row(0))
                                Selector += 1
                            Next

                            Selector = 0
                            For Each Row As DataRow In DS.Tables(2).Rows
                                _Thetak(Selector) = Convert.ToDecimal(Row(0))
                                Selector += 1
                            Next

                            Dim SelectorGamma As Integer = 0
                            Dim SelectorTheta As Integer = 0
                            Dim SelectorThetak As Integer = 0

                            ' Table 3 is a flat list in gamma-major order: thetak advances on each
                            ' row and carries into theta, then gamma. With 2 thetas and 3 thetaks,
                            ' the fifth row lands at (0, 1, 1).
                            For Each Row As DataRow In DS.Tables(3).Rows
                                _Bstar(SelectorGamma, SelectorTheta, SelectorThetak) = Convert.ToDecimal(Row(0))
                                SelectorThetak += 1

                                If SelectorThetak >= ThetakCount Then
                                    SelectorThetak = 0
                                    SelectorTheta += 1
                                End If

                                If SelectorTheta >= ThetaCount Then
                                    SelectorTheta = 0
                                    SelectorGamma += 1
                                End If
                            Next

                            Selector = 0
                            For Each Row As DataRow In DS.Tables(4).Rows
                                _Information(Selector) = Convert.ToDecimal(Row(0))
                                _InformationWeight(Selector) = Convert.ToDecimal(Row(1))
                                Selector += 1
                            Next

                            Selector = 0
                            For Each Row As DataRow In DS.Tables(5).Rows
                                _Lambda(Selector) = Convert.ToDecimal(Row(0))
                                _LambdaWeight(Selector) = Convert.ToDecimal(Row(1))
                                Selector += 1
                            Next

                            Selector = 0
                            For Each Row As DataRow In DS.Tables(7).Rows
                                _Strands(Selector) = Convert.ToInt64(Row(0))
                                Selector += 1
                            Next

                            ' Table 6 rows are (ClassID, Strand, Count) and must be grouped by
                            ' ClassID; a new class opens whenever the ID differs from the previous
                            ' row. The tracker starts at 0, so leading rows with ClassID 0 open no
                            ' class and are passed over by the ItemClassIndex check.
                            Dim ItemClassIndex As Integer = -1
                            Dim StrandIndex As Integer = -1
                            Dim CurrentItemClassID As Long = 0

                            For Each Row As DataRow In DS.Tables(6).Rows
                                Dim ItemClassID As Long = Convert.ToInt64(Row(0))
                                Dim Strand As Long = Convert.ToInt64(Row(1))
                                Dim Count As Integer = Convert.ToInt32(Row(2))

                                If ItemClassID <> CurrentItemClassID Then
                                    ItemClassIndex += 1
                                    CurrentItemClassID = ItemClassID
                                    ' Each new class grows the array by one and gets a zeroed
                                    ' count for every strand, so strands absent from table 6 keep
                                    ' a Count of 0.
                                    ReDim Preserve _ItemClasses(ItemClassIndex)
                                    ReDim _ItemClasses(ItemClassIndex).StrandCounts(StrandCount - 1)

                                    For TempSelector As Integer = 0 To StrandCount - 1
                                        _ItemClasses(ItemClassIndex).StrandCounts(TempSelector).Strand = _Strands(TempSelector)
                                        _ItemClasses(ItemClassIndex).StrandCounts(TempSelector).Count = 0
                                    Next

                                    ' The strand search restarts for each class but continues from
                                    ' the last match within a class. A class's rows must therefore
                                    ' list their strands in _Strands order, and each strand must
                                    ' exist in table 7.
                                    StrandIndex = -1
                                    _ItemClasses(ItemClassIndex).ClassID = ItemClassID
                                    _ItemClasses(ItemClassIndex).DValue = 0
                                    _ItemClasses(ItemClassIndex).ActiveStrands = 0
                                    _ItemClasses(ItemClassIndex).PhistarMprime = 0
                                    _ItemClasses(ItemClassIndex).ItemCount = 0
                                    _ItemClasses(ItemClassIndex).HasAllEnemies = False
                                End If

                                If ItemClassIndex >= 0 Then
                                    Do
                                        StrandIndex += 1
                                    Loop While StrandIndex < StrandCount AndAlso _Strands(StrandIndex) <> Strand
                                    _ItemClasses(ItemClassIndex).StrandCounts(StrandIndex).Count = Count
                                    _ItemClasses(ItemClassIndex).ItemCount += Count
                                End If
                            Next


                            ' Second pass: attaches item sets to each class from tables 8 and 9,
                            ' filtered by ClassID through DataViews.
                            For ItemClassIndex = 0 To _ItemClasses.Length - 1
                                Dim ItemClassID As Long

                                ItemClassID = _ItemClasses(ItemClassIndex).ClassID

                                ' Both tables use the same columns below: 0 set key, 2 strand, 3
                                ' scale name, 4 difficulty, 5 item key.
                                Dim ItemSetView As New DataView(DS.Tables(8), "ClassID=" & ItemClassID.ToString, "", DataViewRowState.CurrentRows)
                                Dim ItemSetView2 As New DataView(DS.Tables(9), "ClassID=" & ItemClassID.ToString, "", DataViewRowState.CurrentRows)
                                Dim ItemSetIndex As Integer = 0
                                Dim Bstar As Decimal = 0

                                If _ItemClasses(ItemClassIndex).ItemCount > _LargestItemCount Then
                                    _LargestItemCount = _ItemClasses(ItemClassIndex).ItemCount
                                End If

                                ' Each row of table 8 is a whole item set that has a difficulty on
                                ' one strand.
                                If ItemSetView.Count > 0 Then
                                    ReDim _ItemClasses(ItemClassIndex).ItemSets(ItemSetView.Count - 1)

                                    For Each View As DataRowView In ItemSetView
                                        Dim CurrentKey As Long

                                        _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).Key = Convert.ToInt64(View.Item(0))
                                        _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).ItemKey = Convert.ToInt64(View.Item(5))
                                        _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).ItemClassIndex = ItemClassIndex
                                        ReDim _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(StrandCount - 1)
                                        CurrentKey = Convert.ToInt64(View.Item(2))

                                        For Index As Integer = 0 To StrandCount - 1
                                            _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).Strand = _Strands(Index)

                                            ' Difficulties given on the RIT scale are stored after
                                            ' Utility.RITToLogit; other values are stored as
                                            ' given.
                                            If CurrentKey = _Strands(Index) Then
                                                If Convert.ToString(View.Item(3)).Equals("RIT", StringComparison.Ordinal) Then
                                                    _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).Difficulty = Utility.RITToLogit(Convert.ToDecimal(View.Item(4)))
                                                Else
                                                    _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).Difficulty = Convert.ToDecimal(View.Item(4))
                                                End If

                                                ' The raw column value, before any conversion, is
                                                ' what is tested against the difficulty bounds.
                                                Bstar = Convert.ToDecimal(View.Item(4))
                                                _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).DifficultySet = True
                                            Else
                                                _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).DifficultySet = False
                                            End If
                                        Next

                                        ' A set whose value falls within the inclusive bounds
                                        ' becomes a first-item candidate, recorded by its
                                        ' position.
                                        If Bstar >= _MinimumDifficulty AndAlso Bstar <= _MaximumDifficulty Then
                                            _InitialItemSets(_InitialItemSetCount).ItemClassIndex = ItemClassIndex
                                            _InitialItemSets(_InitialItemSetCount).ItemSetIndex = ItemSetIndex
                                            _InitialItemSetCount += 1
                                        End If

                                        ItemSetIndex += 1
                                    Next
                                End If

                                ' Table 9 rows are grouped by set key, one row per strand, so a
                                ' set can carry difficulties on several strands. Rows for one key
                                ' must be adjacent, because a change of key closes the previous
                                ' set.
                                If ItemSetView2.Count > 0 Then
                                    Dim PreviousKey As Long
                                    Dim TempKey As Long
                                    Dim TempStrand As Long

                                    ' ItemSetIndex equals the number of table 8 sets, so stepping
                                    ' back one lets the first key change land on the next free
                                    ' slot. With 3 sets from table 8, the first table 9 set goes
                                    ' to index 3.
                                    ItemSetIndex -= 1
                                    ' A PreviousKey of 0 means no set is open yet, so the first
                                    ' key change checks no bounds.
                                    PreviousKey = 0
                                    TempKey = 0
                                    Bstar = 0

                                    For Each View As DataRowView In ItemSetView2
                                        TempKey = Convert.ToInt64(View.Item(0))
                                        If TempKey <> PreviousKey Then
                                            If PreviousKey <> 0 Then
                                                If Bstar >= _MinimumDifficulty AndAlso Bstar <= _MaximumDifficulty Then
                                                    _InitialItemSets(_InitialItemSetCount).ItemClassIndex = ItemClassIndex
                                                    _InitialItemSets(_InitialItemSetCount).ItemSetIndex = ItemSetIndex
                                                    _InitialItemSetCount += 1
                                                End If
                                            End If

                                            ItemSetIndex += 1
                                            PreviousKey = TempKey
                                            Bstar = 0
                                            ' Grows the class's set array by one while keeping the
                                            ' earlier sets; the new set's difficulties start
                                            ' unset.
                                            ReDim Preserve _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex)
                                            ReDim _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(StrandCount - 1)
                                            _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).Key = Convert.ToInt64(View.Item(0))
                                            _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).ItemKey = Convert.ToInt64(View.Item(5))
                                        End If

                                        TempStrand = Convert.ToInt64(View.Item(2))
                                        For Index As Integer = 0 To StrandCount - 1
                                            _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).Strand = _Strands(Index)

                                            If TempStrand = _Strands(Index) Then
                                                ' A multi-strand set's value is its difficulties
                                                ' weighted by the class's strand shares. With strand
                                                ' counts 2 and 2 out of 4 and difficulties 1.0 and
                                                ' 3.0, it is 0.5 + 1.5 = 2.0.
                                                Bstar += Convert.ToDecimal(View.Item(4)) * (CType(_ItemClasses(ItemClassIndex).StrandCounts(Index).Count, Decimal) / CType(_ItemClasses(ItemClassIndex).ItemCount, Decimal))

                                                If Convert.ToString(View.Item(3)).Equals("RIT", StringComparison.Ordinal) Then
                                                    _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).Difficulty = Utility.RITToLogit(Convert.ToDecimal(View.Item(4)))
                                                Else
                                                    _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).Difficulty = Convert.ToDecimal(View.Item(4))
                                                End If

                                                _ItemClasses(ItemClassIndex).ItemSets(ItemSetIndex).StrandDifficulties(Index).DifficultySet = True
                                            End If
                                        Next
                                    Next

                                    ' The last set's value is checked here, since no later key
                                    ' change closes it.
                                    If Bstar >= _MinimumDifficulty AndAlso Bstar <= _MaximumDifficulty Then
                                        _InitialItemSets(_InitialItemSetCount).ItemClassIndex = ItemClassIndex
                                        _InitialItemSets(_InitialItemSetCount).ItemSetIndex = ItemSetIndex
                                        _InitialItemSetCount += 1
                                    End If
                                End If
                            Next

                            ' Trims the candidate array to its filled length, or sets it to
                            ' Nothing when no candidate was found.
                            If _InitialItemSetCount > 0 Then
                                ReDim Preserve _InitialItemSets(_InitialItemSetCount - 1)
                            Else
                                _InitialItemSets = Nothing
                            End If

                            ' Table 10 rows are stored first, then table 11 rows continue from the
                            ' same Selector.
                            Selector = 0
                            For Each Row As DataRow In DS.Tables(10).Rows
                                _PretestItemSets(Selector).Key = Convert.ToInt64(Row(0))
                                _PretestItemSets(Selector).ItemKey = Convert.ToInt64(Row(1))
                                _PretestItemSets(Selector).ItemCount = Convert.ToInt32(Row(2))
                                Selector += 1
                            Next

                            For Each Row As DataRow In DS.Tables(11).Rows
                                _PretestItemSets(Selector).Key = Convert.ToInt64(Row(0))
                                _PretestItemSets(Selector).ItemKey = Convert.ToInt64(Row(1))
                                _PretestItemSets(Selector).ItemCount = Convert.ToInt32(Row(2))
                                Selector += 1
                            Next
                        End If

                        _DataInitialized = True

                        ' Saving happens inside the lock, so threads waiting on it find the entry
                        ' when they check the cache again.
                        If Not _IgnoreCache Then SaveToCache()
                    End If
                End SyncLock
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binary search over an ascending array using 1-based bounds. When Value lies between two
    ''' neighbours, it returns the index of the nearer one, with ties going to the upper. For {0, 1,
    ''' 2, 3}: 1.4 returns 1, 1.5 returns 2, 5 returns 3, and -1 returns 0 once the search runs off
    ''' the low end. An empty array also gives 0. A result of -1 can occur only when Value equals an
    ''' element that is followed by an equal one.
    ''' </summary>
    Private Function FindClosestIndexValue(ByVal TheArray() As Decimal, ByVal Value As Decimal) As Integer
        Dim Mid As Integer
        Dim TheMid As Decimal
        Dim UpperValue As Decimal
        Dim Lower As Integer = 1
        Dim Upper As Integer
        Dim UpperMid As Integer
        Dim NumElements As Integer = TheArray.Length


        Upper = NumElements
        Do While Lower <= Upper
            Mid = (Upper + Lower) \ 2
            TheMid = TheArray(Mid - 1)

            ' The last element has no upper neighbour, so UpperValue becomes Decimal.MaxValue and
            ' any Value at or above the last element returns the last index.
            If Mid < NumElements Then
                UpperMid = Mid + 1
                UpperValue = TheArray(Mid)
            Else
                UpperMid = Upper
                UpperValue = Decimal.MaxValue
            End If

            If Value >= TheMid AndAlso Value < UpperValue Then
                If Math.Abs(TheMid - Value) < Math.Abs(UpperValue - Value) Then
                    Return Mid - 1
                Else
                    Return UpperMid - 1
                End If
            Else
                ' When Value is outside the current pair, the search keeps the half that holds
                ' Value.
                Select Case TheMid
                    Case Is > Value
                        Upper = Mid - 1
                    Case Is < Value
                        Lower = Mid + 1
                    Case Else
                        Return -1
                End Select
            End If
        Loop


        Return 0
    End Function

    ''' <summary>
    ''' Linearly interpolates a weight for ValueToLookup between the nearest table entry and its
    ''' neighbour on Value's side. With values {0, 1, 2} and weights {10, 20, 40}, 1.25 gives
    ''' nearest index 1 and neighbour 2, so 20 + 0.25 × 20 = 25. Beyond either end the neighbour is
    ''' outside the array and the end weight is returned: 5 gives 40 and -1 gives 10. A -1 from the
    ''' search returns 0.
    ''' </summary>
    Private Function GetWeight(ByVal ValueToLookup As Decimal, ByVal LookupValues() As Decimal, ByVal Weights() As Decimal) As Decimal
        Dim FirstIndex As Integer = FindClosestIndexValue(LookupValues, ValueToLookup)

        If FirstIndex <> -1 Then
            ' The sign picks the neighbour: +1 above the nearest entry, -1 below it. A sign of 0,
            ' when Value sits exactly on an entry, makes Distance 0 and returns that entry's
            ' weight.
            Dim FirstSign As Integer = Math.Sign(ValueToLookup - LookupValues(FirstIndex))
            Dim SecondIndex As Integer = FirstIndex + FirstSign
            Dim Distance As Decimal

            If FirstIndex >= 0 AndAlso SecondIndex >= 0 AndAlso FirstIndex < LookupValues.Length AndAlso SecondIndex < LookupValues.Length Then
                Distance = LookupValues(SecondIndex) - LookupValues(FirstIndex)
            Else
                Distance = 0
            End If

            If Distance <> 0 Then
                Return Weights(FirstIndex) + ((ValueToLookup - LookupValues(FirstIndex)) * ((Weights(SecondIndex) - Weights(FirstIndex)) / Distance))
            Else
                Return Weights(FirstIndex)
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Estimates Bstar at (gamma, theta, thetak) from the grid cell nearest each coordinate. To
    ''' that it adds, for each axis on its own, the slope to the neighbouring cell on the value's
    ''' side times the offset. All three slopes start from the same nearest cell, so there are no
    ''' cross terms. Example: grid gammas 1 and 2 with Bstar 0.4 and 0.6, and gamma 1.3 with theta
    ''' and thetak on grid points, give 0.4 + 0.2 × 0.3 = 0.46. Past a grid edge the slope is 0.
    ''' </summary>
    Private Function GetBstar(ByVal gamma As Decimal, ByVal theta As Decimal, ByVal thetak As Decimal) As Decimal
        Dim FirstIndexGamma As Integer = FindClosestIndexValue(_Gamma, gamma)
        Dim FirstIndexTheta As Integer = FindClosestIndexValue(_Theta, theta)
        Dim FirstIndexThetak As Integer = FindClosestIndexValue(_Thetak, thetak)

        ' If the search on any axis returned -1, the result is 0.
        If FirstIndexGamma <> -1 AndAlso FirstIndexTheta <> -1 AndAlso FirstIndexThetak <> -1 Then
            Dim FirstSignGamma As Integer = Math.Sign(gamma - _Gamma(FirstIndexGamma))
            Dim FirstSignTheta As Integer = Math.Sign(theta - _Theta(FirstIndexTheta))
            Dim FirstSignThetak As Integer = Math.Sign(thetak - _Thetak(FirstIndexThetak))
            Dim SecondIndexGamma As Integer = FirstIndexGamma + FirstSignGamma
            Dim SecondIndexTheta As Integer = FirstIndexTheta + FirstSignTheta
            Dim SecondIndexThetak As Integer = FirstIndexThetak + FirstSignThetak
            Dim deltaGamma As Decimal
            Dim deltaTheta As Decimal
            Dim deltaThetak As Decimal

            If FirstIndexGamma <> SecondIndexGamma AndAlso FirstIndexGamma >= 0 AndAlso SecondIndexGamma >= 0 AndAlso FirstIndexGamma < _Gamma.Length AndAlso SecondIndexGamma < _Gamma.Length Then
                Dim DistanceGamma As Decimal = _Gamma(SecondIndexGamma) - _Gamma(FirstIndexGamma)

                If DistanceGamma <> 0 Then
                    deltaGamma = (_Bstar(SecondIndexGamma, FirstIndexTheta, FirstIndexThetak) - _Bstar(FirstIndexGamma, FirstIndexTheta, FirstIndexThetak)) / DistanceGamma
                Else
                    deltaGamma = 0
                End If
            Else
                deltaGamma = 0
            End If

            If FirstIndexTheta <> SecondIndexTheta AndAlso FirstIndexTheta >= 0 AndAlso SecondIndexTheta >= 0 AndAlso FirstIndexTheta < _Theta.Length AndAlso SecondIndexTheta < _Theta.Length Then
                Dim DistanceTheta As Decimal = _Theta(SecondIndexTheta) - _Theta(FirstIndexTheta)

                If DistanceTheta <> 0 Then
                    deltaTheta = (_Bstar(FirstIndexGamma, SecondIndexTheta, FirstIndexThetak) - _Bstar(FirstIndexGamma, FirstIndexTheta, FirstIndexThetak)) / DistanceTheta
                Else
                    deltaTheta = 0
                End If
            Else
                deltaTheta = 0
            End If

            If FirstIndexThetak <> SecondIndexThetak AndAlso FirstIndexThetak >= 0 AndAlso SecondIndexThetak >= 0 AndAlso FirstIndexThetak < _Thetak.Length AndAlso SecondIndexThetak < _Thetak.Length Then
                Dim DistanceThetak As Decimal = _Thetak(SecondIndexThetak) - _Thetak(FirstIndexThetak)

                If DistanceThetak <> 0 Then
                    deltaThetak = (_Bstar(FirstIndexGamma, FirstIndexTheta, SecondIndexThetak) - _Bstar(FirstIndexGamma, FirstIndexTheta, FirstIndexThetak)) / DistanceThetak
                Else
                    deltaThetak = 0
                End If
            Else
                deltaThetak = 0
            End If

            Return _Bstar(FirstIndexGamma, FirstIndexTheta, FirstIndexThetak) + (deltaGamma * (gamma - _Gamma(FirstIndexGamma))) + (deltaTheta * (theta - _Theta(FirstIndexTheta))) + (deltaThetak * (thetak - _Thetak(FirstIndexThetak)))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Information weight interpolated from the information table by GetWeight.
    ''' </summary>
    Public Function CalculateInformationWeight(ByVal information As Decimal) As Decimal
        Return GetWeight(information, _Information, _InformationWeight)
    End Function

    ''' <summary>
    ''' Lambda weight interpolated from the lambda table by GetWeight.
    ''' </summary>
    Public Function CalculateLambdaWeight(ByVal lambda As Decimal) As Decimal
        Return GetWeight(lambda, _Lambda, _LambdaWeight)
    End Function

    ''' <summary>
    ''' Gamma is the ratio lambdaWeight / informationWeight; with 0.5 and 2 it is 0.25, which is
    ''' then looked up in the grid together with theta and thetak. informationWeight must be
    ''' non-zero, because Decimal division by zero throws.
    ''' </summary>
    Public Function CalculateBStar(ByVal theta As Decimal, ByVal thetak As Decimal, ByVal informationWeight As Decimal, ByVal lambdaWeight As Decimal) As Decimal
        Dim Gamma As Decimal

        Gamma = lambdaWeight / informationWeight

        Return GetBstar(Gamma, theta, thetak)
    End Function

    ''' <summary>
    ''' Returns 2 × (P ln P + (1−P) ln(1−P)) − 2 × (P ln Pcut + (1−P) ln(1−Pcut)), with P and Pcut
    ''' taken from Utility.ProbabilityOfSuccess at thetak and thetakcut under the Rasch option. This
    ''' is twice the Kullback–Leibler divergence between the two success probabilities: zero when
    ''' they match, and larger as they move apart. Both probabilities must lie strictly between 0
    ''' and 1, because a logarithm of 0 yields a non-finite Double that cannot convert to Decimal.
    ''' </summary>
    Private Function CalculateLittleLambda(ByVal thetak As Decimal, ByVal thetakcut As Decimal, ByVal bstar As Decimal) As Decimal
        Dim PkTemp As Decimal = Utility.ProbabilityOfSuccess(bstar, thetak, "Rasch", 0D, 0D)
        Dim PkCutTemp As Decimal = Utility.ProbabilityOfSuccess(bstar, thetakcut, "Rasch", 0D, 0D)

        Return CType((2 * ((PkTemp * Math.Log(PkTemp)) + ((1 - PkTemp) * Math.Log((1 - PkTemp))))) - ((2 * ((PkTemp * Math.Log(PkCutTemp)) + ((1 - PkTemp) * Math.Log((1 - PkCutTemp)))))), Decimal)
    End Function

    ''' <summary>
    ''' Adds the information term, informationWeight × P(1−P) with P the success probability at
    ''' theta, to the lambda term, lambdaWeight × LittleLambda. Example: P = 0.5 gives 0.25, so
    ''' weights 2 and 1 with LittleLambda 0.1 yield 0.5 + 0.1 = 0.6.
    ''' </summary>
    Public Function CalculatePhiStar(ByVal theta As Decimal, ByVal thetak As Decimal, ByVal thetakcut As Decimal, ByVal bstar As Decimal, ByVal informationWeight As Decimal, ByVal lambdaWeight As Decimal) As Decimal
        Dim LittleLambda As Decimal
        Dim PTheta As Decimal
        Dim PQTheta As Decimal

        LittleLambda = CalculateLittleLambda(thetak, thetakcut, bstar)
        PTheta = Utility.ProbabilityOfSuccess(bstar, theta, "Rasch", 0D, 0D)
        PQTheta = PTheta * (1 - PTheta)

        Return (informationWeight * PQTheta) + (lambdaWeight * LittleLambda)
    End Function

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Picks the next item set for a test run and writes the bookkeeping into the result document.
    ''' While NumDel is below MaxItems, it computes per-strand targets and may schedule pretests on
    ''' the first call or insert one. It then takes a random first candidate or the best-matching
    ''' sets from the top-priority classes, and draws one of them at random. Once MaxItems is
    ''' reached, it instead checks strand minimums and maximums once and logs any violations.
    ''' </summary>
    Public Function SelectNext(ByVal testGroup As XmlElement, ByVal resultGroup As XmlElement, ByVal resultId As Long) As XmlElement
        Dim StrandData As New StrandAdaptiveData
        ' NumDel on the result element is the number of items already delivered. MaxItems and
        ' MinItems are read through GetUpdateableTestAttribute with both elements, because the
        ' pretest step later writes raised values onto resultGroup.
        Dim NumberDelivered As Integer = Convert.ToInt32(GetAttributeValue(resultGroup, "NumDel", "0"))
        Dim SelectNumber As Integer = Convert.ToInt32(GetAttributeValue(testGroup, "SelectNumber", "0"))
        Dim MaxItems As Integer = Convert.ToInt32(GetUpdateableTestAttribute(resultGroup, testGroup, "MaxItems", "0"))
        ' The scale defaults to RIT when AdaptiveScale is absent. In that case abilities and cuts
        ' are converted with Utility.RITToLogit before use and back with Utility.LogitToRIT when
        ' written.
        Dim ConvertFromRIT As Boolean = GetAttributeValue(testGroup, "AdaptiveScale", "RIT").Equals("RIT", StringComparison.Ordinal)
        Dim NewResult As XmlElement = Nothing

        If NumberDelivered < MaxItems Then
            Dim MinItems As Integer = Convert.ToInt32(GetUpdateableTestAttribute(resultGroup, testGroup, "MinItems", "0"))
            Dim tdoc As XmlDocument = testGroup.OwnerDocument
            Dim rdoc As XmlDocument = resultGroup.OwnerDocument
            ' The result document's Exclude element holds comma-separated Keys, Enemies and
            ' Classes lists that persist across calls.
            Dim excludeElement As XmlElement = CType(rdoc.DocumentElement.SelectSingleNode("Exclude"), XmlElement)
            Dim ExcludeKeys As String = GetElementValue(excludeElement, "Keys", String.Empty)
            Dim ExcludeEnemies As String = GetElementValue(excludeElement, "Enemies", String.Empty)
            Dim ExcludeClasses As String = GetElementValue(excludeElement, "Classes", String.Empty)
            Dim AllClasses As Boolean = False
            Dim SortedKeys() As String = Nothing
            Dim SortedEnemies() As String = Nothing
            Dim SortedClasses() As String = Nothing

            ' A non-zero Classes/@all means every class was exhausted earlier. The class list is
            ' then not parsed for exclusion, and the enemy check is dropped during selection.
            If excludeElement IsNot Nothing Then AllClasses = Convert.ToBoolean(Convert.ToInt32(GetAttributeValue(CType(excludeElement.SelectSingleNode("Classes"), XmlElement), "all", "0")))

            ' Only Strand elements with sel=1 are used, and their order must match _Strands,
            ' because position StrandSelector indexes both StrandDataArray and each class's
            ' StrandCounts.
            Dim StrandsIterator As XPath.XPathNodeIterator = tdoc.DocumentElement.SelectSingleNode("Strands").CreateNavigator.Select("Strand[@sel=1]")
            Dim StrandDataArray(StrandsIterator.Count - 1) As StrandAdaptiveData
            Dim StrandSelector As Integer = 0
            Dim ClassCount As Integer = _ItemClasses.Length
            Dim ScoringKeys As ArrayList = Utility.BuildItemScoringArray(resultGroup)


            ' The lists are sorted so that Array.BinarySearch can test membership. The sort and
            ' the search both use the default string comparer, and they must keep using the same
            ' comparer for the search to work.
            If Not String.IsNullOrEmpty(ExcludeKeys) Then
                SortedKeys = ExcludeKeys.Split(",".ToCharArray())
                If SortedKeys IsNot Nothing AndAlso SortedKeys.Length <> 0 Then Array.Sort(Of String)(SortedKeys)
            End If

            If Not String.IsNullOrEmpty(ExcludeEnemies) Then
                SortedEnemies = ExcludeEnemies.Split(",".ToCharArray())
                If SortedEnemies IsNot Nothing AndAlso SortedEnemies.Length <> 0 Then Array.Sort(Of String)(SortedEnemies)
            End If

            If Not AllClasses AndAlso Not String.IsNullOrEmpty(ExcludeClasses) Then
                SortedClasses = ExcludeClasses.Split(",".ToCharArray())

                If SortedClasses IsNot Nothing AndAlso SortedClasses.Length <> 0 Then Array.Sort(Of String)(SortedClasses)
            End If

            ' StrandData describes the test as a whole (Strand 0). It starts from StartInformation
            ' and StartAbility and is passed with the scored items to
            ' Utility.CalculateAIRAdaptiveParameters. Its Theta and InformationWeight then feed
            ' every strand's Bstar below.
            StrandData.Strand = 0
            StrandData.Information = Convert.ToDecimal(GetAttributeValue(testGroup, "StartInformation", "0.01"))
            StrandData.ConvertFromRIT = ConvertFromRIT
            If ConvertFromRIT Then StrandData.Theta = Utility.RITToLogit(Convert.ToDecimal(GetAttributeValue(testGroup, "StartAbility", "200"))) Else StrandData.Theta = Convert.ToDecimal(GetAttributeValue(testGroup, "StartAbility", "0"))
            Utility.CalculateAIRAdaptiveParameters(ScoringKeys, StrandData)
            StrandData.InformationWeight = CalculateInformationWeight(StrandData.Information)

            Do While StrandsIterator.MoveNext
                Dim aNav As XPath.XPathNavigator = StrandsIterator.Current.Clone

                ' Maps the attributes id, stabil, stinfo, min, max, cut and lamult onto the
                ' strand's fields; stabil and cut are converted when the test uses RIT.
                If aNav.MoveToFirstAttribute Then
                    Do
                        If aNav.Name.Equals("id", StringComparison.Ordinal) Then
                            StrandDataArray(StrandSelector).Strand = aNav.ValueAsLong
                        ElseIf aNav.Name.Equals("stabil", StringComparison.Ordinal) Then
                            If ConvertFromRIT Then StrandDataArray(StrandSelector).Theta = Utility.RITToLogit(Convert.ToDecimal(aNav.ValueAsDouble)) Else StrandDataArray(StrandSelector).Theta = Convert.ToDecimal(aNav.ValueAsDouble)
                        ElseIf aNav.Name.Equals("stinfo", StringComparison.Ordinal) Then
                            StrandDataArray(StrandSelector).Information = Convert.ToDecimal(aNav.ValueAsDouble)
                        ElseIf aNav.Name.Equals("min", StringComparison.Ordinal) Then
                            StrandDataArray(StrandSelector).MinItems = aNav.ValueAsInt
                        ElseIf aNav.Name.Equals("max", StringComparison.Ordinal) Then
                            StrandDataArray(StrandSelector).MaxItems = aNav.ValueAsInt
                        ElseIf aNav.Name.Equals("cut", StringComparison.Ordinal) Then
                            If ConvertFromRIT Then StrandDataArray(StrandSelector).ThetaCut = Utility.RITToLogit(Convert.ToDecimal(aNav.ValueAsDouble)) Else StrandDataArray(StrandSelector).ThetaCut = Convert.ToDecimal(aNav.ValueAsDouble)
                        ElseIf aNav.Name.Equals("lamult", StringComparison.Ordinal) Then
                            StrandDataArray(StrandSelector).LambdaWeightMultiplier = Convert.ToDecimal(aNav.ValueAsDouble)
                        End If
                    Loop While aNav.MoveToNextAttribute
                End If

                StrandDataArray(StrandSelector).ConvertFromRIT = ConvertFromRIT

                Utility.CalculateAIRAdaptiveParameters(ScoringKeys, StrandDataArray(StrandSelector))

                ' For each strand: the lambda weight is the table weight times lamult. The target
                ' Bstar comes from the overall theta, this strand's theta and both weights, and
                ' Phistar and LittleLambda are then computed at that Bstar.
                StrandDataArray(StrandSelector).LambdaWeight = CalculateLambdaWeight(StrandDataArray(StrandSelector).Lambda) * StrandDataArray(StrandSelector).LambdaWeightMultiplier
                StrandDataArray(StrandSelector).Bstar = CalculateBStar(StrandData.Theta, StrandDataArray(StrandSelector).Theta, StrandData.InformationWeight, StrandDataArray(StrandSelector).LambdaWeight)
                StrandDataArray(StrandSelector).Phistar = CalculatePhiStar(StrandData.Theta, StrandDataArray(StrandSelector).Theta, StrandDataArray(StrandSelector).ThetaCut, StrandDataArray(StrandSelector).Bstar, StrandData.InformationWeight, StrandDataArray(StrandSelector).LambdaWeight)
                StrandDataArray(StrandSelector).LittleLambda = CalculateLittleLambda(StrandDataArray(StrandSelector).Theta, StrandDataArray(StrandSelector).ThetaCut, StrandDataArray(StrandSelector).Bstar)

                ' Scores every class against this strand. Value1 counts the class's items in the
                ' strand that go toward the unmet minimum; Value2 counts how many more still fit
                ' under the maximum. Example: Count 3, min 5, max 8, 3 delivered gives Value1 =
                ' min(3, 2) = 2 and Value2 = min(5, 3) − 2 = 1, so DValue = 2 × 20 + 1 = 41. Items
                ' toward the minimum thus count twenty times as much as the rest.
                For Selector As Integer = 0 To ClassCount - 1
                    Dim Value1 As Integer = Math.Max(Math.Min(_ItemClasses(Selector).StrandCounts(StrandSelector).Count, StrandDataArray(StrandSelector).MinItems - StrandDataArray(StrandSelector).ItemsDelivered), 0)
                    Dim Value2 As Integer = Math.Max((Math.Min(StrandDataArray(StrandSelector).MaxItems - StrandDataArray(StrandSelector).ItemsDelivered, _ItemClasses(Selector).StrandCounts(StrandSelector).Count) - Value1), 0)

                    _ItemClasses(Selector).StrandCounts(StrandSelector).DValue = (Value1 * 20) + Value2
                    _ItemClasses(Selector).DValue += _ItemClasses(Selector).StrandCounts(StrandSelector).DValue

                    ' Only strands the class actually covers add to ActiveStrands and
                    ' PhistarMprime, which is the class's Phistar weighted by strand share.
                    ' Phistar 0.4 on 3 of 4 items and 0.2 on 1 gives 0.3 + 0.05 = 0.35. These
                    ' totals are added onto the instance's fields.
                    If _ItemClasses(Selector).StrandCounts(StrandSelector).Count > 0 Then
                        _ItemClasses(Selector).ActiveStrands += 1
                        _ItemClasses(Selector).PhistarMprime += (CType(StrandDataArray(StrandSelector).Phistar, Double) * (CType(_ItemClasses(Selector).StrandCounts(StrandSelector).Count, Double) / CType(_ItemClasses(Selector).ItemCount, Double)))
                    End If
                Next

                StrandSelector += 1
            Loop

            ' Pretests are scheduled only on the first call, when a pretest pool exists and the
            ' result holds no Pretest element yet. PretestMin is the budget of pretest items.
            If NumberDelivered = 0 AndAlso _PretestItemSetCount > 0 AndAlso rdoc.DocumentElement.SelectSingleNode("Pretests/Pretest") Is Nothing Then
                Dim PretestCount As Integer = Convert.ToInt32(GetAttributeValue(testGroup, "PretestMin", "0"))

                If PretestCount > 0 Then
                    Dim SortList As New ArrayList
                    Dim TotalItems As Integer = 0
                    Dim LargestSet As Integer = 1
                    Dim CheckEnemies As Boolean = (SortedEnemies IsNot Nothing AndAlso SortedEnemies.Length <> 0)

                    For Selector As Integer = 0 To _PretestItemSetCount - 1
                        Dim UseItem As Boolean = False

                        ' Here UseItem True means the set is left out because its ItemKey is on
                        ' the enemy list.
                        If CheckEnemies Then
                            Dim ItemKey As String = Convert.ToString(_PretestItemSets(Selector).ItemKey)

                            UseItem = (Array.BinarySearch(Of String)(SortedEnemies, ItemKey) >= 0)
                        End If

                        If Not UseItem Then SortList.Add(_PretestItemSets(Selector))
                    Next

                    If SortList.Count > 0 Then
                        Dim Largest As PretestItemSet

                        ' After sorting by ItemCount ascending, MaxCount is the largest set size
                        ' and MinCount is the length of the prefix still eligible.
                        SortList.Sort(New PretestItemSetSort)
                        Largest = CType(SortList(SortList.Count - 1), PretestItemSet)
                        Dim MaxCount As Integer = Largest.ItemCount
                        Dim MinCount As Integer = SortList.Count
                        Dim Container As XmlElement = CType(rdoc.DocumentElement.SelectSingleNode("Pretests"), XmlElement)

                        If Container Is Nothing Then
                            Container = rdoc.CreateElement("Pretests")

                            rdoc.DocumentElement.AppendChild(Container)
                            SetAttributeValue(Container, "Exclude", "1")
                        End If

                        ' Draws sets at random until the budget is spent or no set fits. Once the
                        ' remaining budget is below MaxCount, the prefix is cut back to sets no
                        ' larger than the budget. Example with sizes {1, 1, 2, 3} and budget 4:
                        ' any set may be drawn first. If the 3 is drawn, 1 remains and the prefix
                        ' shrinks to the two 1s; one of them is drawn, for a total of 4.
                        Do While PretestCount > 0
                            If PretestCount < MaxCount Then
                                Dim TempSelector As Integer = MinCount

                                ' Steps down from the end of the prefix to the last set whose size
                                ' fits the remaining budget. Reaching -1 means none fits, which
                                ' leaves MinCount at 0.
                                Do
                                    TempSelector -= 1
                                    If TempSelector < 0 Then Exit Do
                                Loop While CType(SortList(TempSelector), PretestItemSet).ItemCount > PretestCount

                                MinCount = TempSelector + 1

                                If MinCount > 0 Then MaxCount = CType(SortList(MinCount - 1), PretestItemSet).ItemCount
                            End If

                            If MinCount > 0 Then
                                Dim ItemIndex As Integer = rndGen.Next(0, MinCount)
                                Dim PretestGroup As XmlElement = rdoc.CreateElement("Pretest")
                                Dim Selected As PretestItemSet = CType(SortList(ItemIndex), PretestItemSet)
                                Dim KeyAsString As String = Convert.ToString(Selected.Key)

                                SetAttributeValue(PretestGroup, "Key", KeyAsString)
                                SetAttributeValue(PretestGroup, "ItemKey", Convert.ToString(Selected.ItemKey))
                                SetAttributeValue(PretestGroup, "ItemCount", Convert.ToString(Selected.ItemCount))

                                ' Each scheduled pretest key is added to ExcludeKeys so the same
                                ' set is not also chosen as an operational item.
                                If Not String.IsNullOrEmpty(ExcludeKeys) Then
                                    ExcludeKeys &= "," & KeyAsString
                                Else
                                    ExcludeKeys = KeyAsString
                                End If

                                Container.AppendChild(PretestGroup)

                                If LargestSet < Selected.ItemCount Then LargestSet = Selected.ItemCount

                                ' Removing the drawn set and decrementing MinCount keeps the
                                ' prefix boundary correct, because the list stays sorted.
                                SortList.RemoveAt(ItemIndex)
                                MinCount -= 1
                                TotalItems += Selected.ItemCount
                                PretestCount -= Selected.ItemCount
                            End If

                            ' The loop ends when the budget is used up or the eligible prefix is
                            ' empty.
                            If PretestCount <= 0 Or MinCount <= 0 Then Exit Do
                        Loop

                        Dim StartsAfter As Integer = Convert.ToInt32(GetAttributeValue(testGroup, "PretestStartsAfter", "0"))

                        ' Total, Largest and StartsAfter control the insertion step below.
                        ' MinItems and MaxItems grow by the scheduled pretest items so the test
                        ' length makes room for them.
                        SetAttributeValue(Container, "Total", Convert.ToString(TotalItems))
                        SetAttributeValue(Container, "Largest", Convert.ToString(LargestSet))
                        SetAttributeValue(Container, "StartsAfter", Convert.ToString(StartsAfter))
                        MaxItems += TotalItems
                        MinItems += TotalItems
                        SetAttributeValue(resultGroup, "MinItems", Convert.ToString(MinItems))
                        SetAttributeValue(resultGroup, "MaxItems", Convert.ToString(MaxItems))

                        ' The exclusion list is sorted again because keys were appended to it.
                        If TotalItems > 0 AndAlso Not String.IsNullOrEmpty(ExcludeKeys) Then
                            SortedKeys = ExcludeKeys.Split(",".ToCharArray())
                            If SortedKeys IsNot Nothing AndAlso SortedKeys.Length <> 0 Then Array.Sort(Of String)(SortedKeys)
                        End If
                    End If
                End If
            End If

            Dim InitialItemSets As New ArrayList
            Dim StrandCount As Integer = _Strands.Length
            Dim pretestContainer As XmlElement = CType(rdoc.DocumentElement.SelectSingleNode("Pretests"), XmlElement)
            Dim totalPretest As Integer = Convert.ToInt32(GetAttributeValue(pretestContainer, "Total", "0"))
            Dim returnedPretest As Boolean = False

            ' When the Pretests container is not yet marked Exclude=1, every listed pretest key is
            ' appended to the exclusion list once, and the container is then marked.
            If totalPretest > 0 AndAlso Convert.ToInt32(GetAttributeValue(pretestContainer, "Exclude", "0")) = 0 Then
                Dim pretestList As XmlNodeList = pretestContainer.SelectNodes("Pretest")

                If pretestList.Count > 0 Then
                    For Each aPretest As XmlElement In pretestList
                        Dim keyAsString As String = GetAttributeValue(aPretest, "Key", String.Empty)

                        If Not String.IsNullOrEmpty(keyAsString) Then
                            If Not String.IsNullOrEmpty(ExcludeKeys) Then
                                ExcludeKeys &= "," & keyAsString
                            Else
                                ExcludeKeys = keyAsString
                            End If
                        End If
                    Next

                    If Not String.IsNullOrEmpty(ExcludeKeys) Then
                        SortedKeys = ExcludeKeys.Split(",".ToCharArray())
                        If SortedKeys IsNot Nothing AndAlso SortedKeys.Length <> 0 Then Array.Sort(Of String)(SortedKeys)
                    End If
                    SetAttributeValue(pretestContainer, "Exclude", "1")
                End If
            End If

            If totalPretest > 0 Then
                Dim startsAfter As Integer = Convert.ToInt32(GetAttributeValue(pretestContainer, "StartsAfter", "0"))
                Dim endsBefore As Integer = Convert.ToInt32(GetAttributeValue(testGroup, "PretestEndsBefore", Convert.ToString(MaxItems + 1)))
                Dim largestPretest As Integer = Convert.ToInt32(GetAttributeValue(pretestContainer, "Largest", "1"))

                ' A pretest may be inserted only while NumDel is in [StartsAfter,
                ' PretestEndsBefore), and the chance grows with items delivered past StartsAfter.
                ' Example: StartsAfter 5, EndsBefore 40, _LargestItemCount 5, NumDel 10, Largest 2
                ' and Total 4 give (5 + 4) / (35 − 5) = 0.3. A window no longer than
                ' _LargestItemCount gives probability 1.
                If NumberDelivered >= startsAfter AndAlso NumberDelivered < endsBefore Then
                    Dim Probability As Double = 0

                    If (endsBefore - startsAfter) - _LargestItemCount > 0 Then
                        Probability = ((NumberDelivered - startsAfter) + Math.Max(largestPretest, totalPretest)) / CType((endsBefore - startsAfter) - _LargestItemCount, Double)
                    Else
                        Probability = 1
                    End If

                    If Probability > 0 AndAlso rndGen.NextDouble < Probability Then
                        ' The first remaining Pretest element is used. It becomes a candidate
                        ' ItemSet carrying only Key and ItemKey, and is removed from the
                        ' container.
                        Dim singlePretest As XmlElement = CType(pretestContainer.SelectSingleNode("Pretest"), XmlElement)

                        If singlePretest IsNot Nothing Then
                            Dim itemCount As Integer = Convert.ToInt32(GetAttributeValue(singlePretest, "ItemCount", "0"))
                            Dim PretestItem As ItemSet

                            ' Gives the set a one-entry difficulty array rather than a null
                            ' StrandDifficulties.
                            PretestItem.StrandDifficulties = New StrandDifficulty(0) {}
                            PretestItem.Key = Convert.ToInt64(GetAttributeValue(singlePretest, "Key", "0"))
                            PretestItem.ItemKey = Convert.ToInt64(GetAttributeValue(singlePretest, "ItemKey", "0"))
                            InitialItemSets.Add(PretestItem)
                            returnedPretest = True
                            pretestContainer.RemoveChild(singlePretest)
                            totalPretest -= itemCount

                            ' When the scheduled total is used up, the container is removed.
                            ' Otherwise StartsAfter moves past this set's items, so the next
                            ' pretest waits until they are delivered, and Largest is recomputed if
                            ' this was the largest set.
                            If totalPretest <= 0 Then
                                rdoc.DocumentElement.RemoveChild(pretestContainer)
                            Else
                                SetAttributeValue(pretestContainer, "Total", Convert.ToString(totalPretest))
                                SetAttributeValue(pretestContainer, "StartsAfter", Convert.ToString(NumberDelivered + itemCount))

                                If itemCount = largestPretest AndAlso largestPretest > 1 Then
                                    Dim preTestEnum As IEnumerator = rdoc.DocumentElement.SelectNodes("Pretests/Pretest").GetEnumerator

                                    largestPretest = 1

                                    Do While preTestEnum.MoveNext
                                        itemCount = Convert.ToInt32(GetAttributeValue(CType(preTestEnum.Current, XmlElement), "ItemCount", "0"))

                                        If itemCount > largestPretest Then largestPretest = itemCount
                                    Loop
                                    SetAttributeValue(pretestContainer, "Largest", Convert.ToString(largestPretest))
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Operational selection runs only when no pretest was taken in this call.
            If Not returnedPretest Then
                ' For the first item, a random first-item candidate is drawn. Candidates whose
                ' ItemKey is an enemy are discarded until one is accepted or the list is empty;
                ' key and class exclusions are not checked here.
                If NumberDelivered = 0 AndAlso _InitialItemSetCount > 0 Then
                    Dim List As New ArrayList

                    For Selector As Integer = 0 To _InitialItemSetCount - 1
                        List.Add(_InitialItemSets(Selector))
                    Next

                    Do
                        Dim SelectIndex As Integer = rndGen.Next(0, List.Count)
                        Dim TempItemSetIndeces As ItemSetIndecies = CType(List(SelectIndex), ItemSetIndecies)
                        Dim TempItemSet As ItemSet = _ItemClasses(TempItemSetIndeces.ItemClassIndex).ItemSets(TempItemSetIndeces.ItemSetIndex)
                        Dim KeyAsString As String = Convert.ToString(TempItemSet.Key)
                        Dim ItemAsString As String = Convert.ToString(TempItemSet.ItemKey)

                        If SortedEnemies Is Nothing OrElse Array.BinarySearch(Of String)(SortedEnemies, ItemAsString) < 0 Then
                            InitialItemSets.Add(TempItemSet)
                        Else
                            List.RemoveAt(SelectIndex)
                        End If
                    Loop While List.Count > 0 AndAlso InitialItemSets.Count = 0
                End If

                ' Otherwise the best-matching sets are picked from the classes in priority order.
                If InitialItemSets.Count = 0 Then
                    Dim PreviousBestValue As Double = Double.MinValue
                    Dim IncludeEnemies As Boolean = True
                    Dim CheckClasses As Boolean = (SortedClasses IsNot Nothing AndAlso SortedClasses.Length <> 0)

                    ' DValue becomes priority per item of the class: a DValue of 41 over 4 items
                    ' gives 10.25.
                    For Selector As Integer = 0 To ClassCount - 1
                        _ItemClasses(Selector).DValue = _ItemClasses(Selector).DValue / CType(_ItemClasses(Selector).ItemCount, Double)
                    Next

                    ' There are at most two passes. The first honours class and enemy exclusions.
                    ' If it finds nothing, AllClasses is set, IncludeEnemies becomes False, and
                    ' the second pass uses only the key exclusion.
                    Do

                        Dim SortList As New ArrayList

                        If AllClasses Then
                            IncludeEnemies = False
                        End If
                        For Selector As Integer = 0 To ClassCount - 1
                            Dim UseClass As Boolean = False

                            ' UseClass True means the class is on the excluded-classes list and is
                            ' skipped.
                            If IncludeEnemies AndAlso CheckClasses Then
                                Dim ClassAsString As String = Convert.ToString(_ItemClasses(Selector).ClassID)

                                UseClass = (Array.BinarySearch(Of String)(SortedClasses, ClassAsString) >= 0)
                            End If

                            ' ItemClass is a structure, so SortList holds boxed copies. Their
                            ' ItemSets arrays are still the instance's own, so the BstarValue
                            ' writes below land in the pool.
                            If Not UseClass Then SortList.Add(_ItemClasses(Selector))
                        Next
                        SortList.Sort(New PhistarMPrimeItemClassSort)

                        Dim CheckEnemies As Boolean = (SortedEnemies IsNot Nothing AndAlso SortedEnemies.Length <> 0)
                        Dim CheckKeys As Boolean = (SortedKeys IsNot Nothing AndAlso SortedKeys.Length <> 0)
                        Dim Count As Integer = 0
                        Dim CurrentDValue As Double = -1
                        Dim CurrentPhistarMprime As Double = 0
                        Dim HasAtLeastOneItem As Boolean = False

                        For Each X As ItemClass In SortList
                            Dim CurrentClass As ItemClass = X

                            HasAtLeastOneItem = False

                            ' AndAlso binds tighter than OrElse. Once candidates exist, the walk
                            ' stops at the first class with a different DValue, or with a
                            ' different PhistarMprime after 4 classes have supplied sets.
                            If CurrentClass.DValue <> CurrentDValue OrElse CurrentClass.PhistarMprime <> CurrentPhistarMprime AndAlso Count >= 4 Then
                                If InitialItemSets.Count > 0 Then Exit For
                            End If

                            CurrentDValue = CurrentClass.DValue
                            CurrentPhistarMprime = CurrentClass.PhistarMprime
                            ' Scores each set by its distance from the strand targets, weighting
                            ' each strand by the class's item count there and dividing by
                            ' ItemCount. Example: counts 3 and 1, a difficulty of 1.2 on the first
                            ' strand only, and a target of 0.5 give 0.7 × 3 / 4 = 0.525.
                            For Selector As Integer = 0 To CurrentClass.ItemSets.Length - 1
                                CurrentClass.ItemSets(Selector).BstarValue = CType(0, Decimal)
                                For index As Integer = 0 To StrandCount - 1
                                    If CurrentClass.ItemSets(Selector).StrandDifficulties(index).DifficultySet Then CurrentClass.ItemSets(Selector).BstarValue += Math.Abs(CType(StrandDataArray(index).Bstar, Decimal) - CType(CurrentClass.ItemSets(Selector).StrandDifficulties(index).Difficulty, Decimal)) * CType(CurrentClass.StrandCounts(index).Count, Decimal)
                                Next
                                CurrentClass.ItemSets(Selector).BstarValue /= CType(CurrentClass.ItemCount, Decimal)

                                Dim KeyAsString As String = Convert.ToString(CurrentClass.ItemSets(Selector).Key)
                                Dim ItemAsString As String = Convert.ToString(CurrentClass.ItemSets(Selector).ItemKey)
                                Dim UseItem As Boolean = False

                                ' Sets whose key is excluded are skipped in every pass; enemy
                                ' items are skipped only while IncludeEnemies is True.
                                If CheckKeys AndAlso Array.BinarySearch(Of String)(SortedKeys, KeyAsString) >= 0 Then UseItem = True

                                If Not UseItem Then
                                    If IncludeEnemies AndAlso CheckEnemies AndAlso Array.BinarySearch(Of String)(SortedEnemies, ItemAsString) >= 0 Then UseItem = True
                                End If

                                If Not UseItem Then
                                    Dim BstarValue As Double

                                    HasAtLeastOneItem = True
                                    BstarValue = CType(CurrentClass.ItemSets(Selector).BstarValue, Double)
                                    ' Keeps the SelectNumber sets with the lowest BstarValue.
                                    ' While the list fills, PreviousBestValue tracks the largest
                                    ' kept value, and the full list is sorted ascending. After
                                    ' that, a better set is inserted in order, the last one is
                                    ' dropped, and PreviousBestValue becomes the new last value.
                                    If InitialItemSets.Count < SelectNumber Then
                                        If PreviousBestValue < BstarValue Then PreviousBestValue = BstarValue
                                        InitialItemSets.Add(CurrentClass.ItemSets(Selector))
                                        If InitialItemSets.Count = SelectNumber AndAlso SelectNumber > 1 Then InitialItemSets.Sort(New BstarItemSetSort)
                                    ElseIf BstarValue < PreviousBestValue Then
                                        For InnerSelector As Integer = 0 To SelectNumber - 1
                                            If CType(InitialItemSets(InnerSelector), ItemSet).BstarValue > BstarValue Then
                                                InitialItemSets.Insert(InnerSelector, CurrentClass.ItemSets(Selector))
                                                Exit For
                                            End If
                                        Next

                                        InitialItemSets.RemoveAt(SelectNumber)
                                        PreviousBestValue = CType(CType(InitialItemSets(SelectNumber - 1), ItemSet).BstarValue, Double)
                                    End If
                                End If
                            Next

                            ' A class with no usable set is appended to ExcludeClasses so later
                            ' calls skip it. Classes that did supply sets count toward the 4-class
                            ' limit.
                            If Not HasAtLeastOneItem Then
                                Dim ClassAsString As String = Convert.ToString(CurrentClass.ClassID)

                                If Not String.IsNullOrEmpty(ExcludeClasses) Then ExcludeClasses &= "," & ClassAsString Else ExcludeClasses = ClassAsString
                            Else
                                Count += 1
                            End If
                        Next

                        SetElementValue(excludeElement, "Classes", ExcludeClasses)
                        ' If nothing usable was found in this pass, the whole pool is marked
                        ' exhausted with Classes/@all=1 and the exhaustion is logged through
                        ' Utility.LogError.
                        If InitialItemSets.Count = 0 Then
                            AllClasses = True
                            If excludeElement IsNot Nothing Then
                                SetAttributeValue(CType(excludeElement.SelectSingleNode("Classes"), XmlElement), "all", "1")
                                Utility.LogError(_ProgramID, 1000, "All items in pool for " & _FormName & " exhausted.", "All items in pool for " & _FormName & " exhausted for result id " & Convert.ToString(resultId))
                            End If
                        End If
                    Loop While IncludeEnemies AndAlso InitialItemSets.Count = 0
                End If
            End If

            ' One of the kept candidates is drawn at random.
            If InitialItemSets.Count > 0 Then
                Dim selector As Integer = rndGen.Next(0, InitialItemSets.Count)
                Dim selected As ItemSet = CType(InitialItemSets(selector), ItemSet)
                Dim keyAsString As String = Convert.ToString(selected.Key)

                ' When a result element is present, the chosen key is appended to Exclude/Keys, or
                ' for a pretest only the accumulated list is stored. The element then gets the
                ' overall ability and information.
                If NewResult IsNot Nothing Then
                    If Not returnedPretest Then
                        If Not String.IsNullOrEmpty(ExcludeKeys) Then
                            SetElementValue(excludeElement, "Keys", ExcludeKeys & "," & keyAsString)
                        Else
                            SetElementValue(excludeElement, "Keys", keyAsString)
                        End If
                    Else
                        SetElementValue(excludeElement, "Keys", ExcludeKeys)
                    End If

                    If Not returnedPretest Then
                        If StrandData.ConvertFromRIT Then
                            SetAttributeValue(NewResult, "Abil", Utility.LogitToRIT(StrandData.Theta).ToString)
                        Else
                            SetAttributeValue(NewResult, "Abil", StrandData.Theta.ToString)
                        End If
                        SetAttributeValue(NewResult, "Info", StrandData.Information.ToString)
                        Dim tic As ItemClass = _ItemClasses(selected.ItemClassIndex)

                        ' For each strand, writes the running total (delivered items plus the
                        ' chosen class's items) and the percent of the minimum delivered: 3 of 8
                        ' gives 37.5, and a min of 0 gives 100. It also writes ability,
                        ' information and lambda. The Abil_, Lambda_ and Info_ attributes go on
                        ' the result only for strands the class covers.
                        For index As Integer = 0 To StrandCount - 1
                            Dim strandNode As XmlElement = CType(rdoc.DocumentElement.SelectSingleNode("Strands/Strand[@id='" & _Strands(index).ToString() & "']"), XmlElement)
                            Dim min As Integer = Convert.ToInt32(GetAttributeValue(strandNode, "min", "0"))
                            Dim max As Integer = Convert.ToInt32(GetAttributeValue(strandNode, "max", "0"))

                            SetAttributeValue(strandNode, "total", (StrandDataArray(index).ItemsDelivered + tic.StrandCounts(index).Count).ToString)

                            If min > 0 Then SetAttributeValue(strandNode, "percent", Math.Round(CType(StrandDataArray(index).ItemsDelivered, Double) / CType(min, Double) * 100, 2, MidpointRounding.AwayFromZero).ToString) Else SetAttributeValue(strandNode, "percent", "100")

                            If StrandDataArray(index).ConvertFromRIT Then
                                If tic.StrandCounts(index).Count > 0 Then SetAttributeValue(NewResult, "Abil_" & _Strands(index).ToString(), Utility.LogitToRIT(StrandDataArray(index).Theta).ToString)
                                SetAttributeValue(strandNode, "abil", Utility.LogitToRIT(StrandDataArray(index).Theta).ToString)
                            Else
                                If tic.StrandCounts(index).Count > 0 Then SetAttributeValue(NewResult, "Abil_" & _Strands(index).ToString(), StrandDataArray(index).Theta.ToString)
                                SetAttributeValue(strandNode, "abil", StrandDataArray(index).Theta.ToString)
                            End If
                            If tic.StrandCounts(index).Count > 0 Then
                                SetAttributeValue(NewResult, "Lambda_" & _Strands(index).ToString(), StrandDataArray(index).Lambda.ToString)
                                SetAttributeValue(NewResult, "Info_" & _Strands(index).ToString(), StrandDataArray(index).Information.ToString)
                            End If
                            SetAttributeValue(strandNode, "info", StrandDataArray(index).Information.ToString)
                            SetAttributeValue(strandNode, "lambda", StrandDataArray(index).Lambda.ToString)
                        Next
                    End If
                Else
                    Throw New Exception("Selected a group or item with an internal key of " & keyAsString & ", but no item(s) were available.")
                End If
            End If
        Else
            ' The test length has been reached, so the strand check runs here, once, guarded by
            ' Strands/@checked.
            Dim rdoc As XmlDocument = resultGroup.OwnerDocument
            Dim propsNav As System.Xml.XPath.XPathNavigator = CType(rdoc.DocumentElement.SelectSingleNode("Props"), XmlElement).CreateNavigator
            Dim strandContainer As XmlElement = CType(rdoc.DocumentElement.SelectSingleNode("Strands"), XmlElement)
            Dim belowMin As Boolean = False
            Dim aboveMax As Boolean = False

            If GetAttributeValue(strandContainer, "checked", "0") = "0" Then
                For Each strandNode As XmlElement In strandContainer.SelectNodes("Strand")
                    Dim min As Integer = Convert.ToInt32(GetAttributeValue(strandNode, "min", "0"))
                    Dim max As Integer = Convert.ToInt32(GetAttributeValue(strandNode, "max", "0"))
                    Dim strand As Long = Convert.ToInt64(GetAttributeValue(strandNode, "id", "0"))
                    ' Counts the delivered items in this strand from Props, leaving out those with
                    ' a non-zero PT attribute.
                    Dim delivered As Integer = Convert.ToInt32(propsNav.Evaluate("count(Item[@Strand=" & Convert.ToString(strand) & " and (not(@PT) or @PT=0)])"))

                    SetAttributeValue(strandNode, "total", delivered.ToString)
                    If min > 0 Then SetAttributeValue(strandNode, "percent", Math.Round(CType(delivered, Double) / CType(min, Double) * 100, 2, MidpointRounding.AwayFromZero).ToString) Else SetAttributeValue(strandNode, "percent", "100")
                    ' A strand below its minimum is not also tested against its maximum.
                    If delivered < min Then
                        belowMin = True
                    ElseIf delivered > max Then
                        aboveMax = True
                    End If
                Next

                ' Builds one message naming the form and result id for each kind of violation, and
                ' logs it under the application registered as VELTADOR.
                If belowMin OrElse aboveMax Then
                    Dim sb As New System.Text.StringBuilder
                    Dim applicationId As Long = BRIDATOR.Utilities.Applications.Register("VELTADOR")

                    If belowMin Then
                        sb.Append("The strand minimum was not met in ")
                        sb.Append(_FormName)
                        sb.Append(" for result id ")
                        sb.Append(resultId)
                        sb.Append(".")
                    End If

                    If aboveMax Then
                        If belowMin Then
                            sb.Append(Utility.NewLine)
                            sb.Append(Utility.NewLine)
                        End If
                        sb.Append("The strand maximum was exceeded in ")
                        sb.Append(_FormName)
                        sb.Append(" for result id ")
                        sb.Append(resultId)
                        sb.Append(".")
                    End If


                    BRIDATOR.Utilities.Logs.Log(_ProgramID, applicationId, 2001, "Strand Min/Max Violation of " & _FormName & " for result id " & resultId.ToString, sb.ToString)
                End If

                ' Marks the check as done so later calls do not log again.
                SetAttributeValue(strandContainer, "checked", "1")
            End If
        End If


        Return NewResult
    End Function

    ''' <summary>
    ''' Written at the head of every cached buffer. InitializeFromCache reads Decimal values for
    ''' version 2 and above and Double values below it, so a layout change needs a new number and a
    ''' matching read path.
    ''' </summary>
    Private Const CacheSerializationVersion As Integer = 2

#End Region

End Class
