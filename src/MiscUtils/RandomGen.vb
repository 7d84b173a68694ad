' Supplies weighted picks from a table, dice rolls, inclusive ranges, normal samples and random
' list picks, all drawn from one MersenneTwister seeded at construction, so the same seed repeats
' the same sequence. Weighted results are added one at a time or from a database query; adding
' marks the lookup array stale, and roll rebuilds it through buildHashTable before picking. The
' lookup array is stored in GlobalCache under a key built from the weighted list, so instances
' with identical lists reuse one array.
Imports Newtonsoft.Json

Namespace MiscUtils
Public Class RandomGen
    ''' <summary>
    ''' Parsed dice strings, keyed by the exact string, so each distinct string is split only once.
    ''' </summary>
    Private ReadOnly _dicDieRollCache As New Dictionary(Of String, DieRollCacheEntry)
    Private ReadOnly _lstPossibleResults As New List(Of WeightedResult)
    ''' <summary>
    ''' Cleared by every addWeightedResult; roll rebuilds the lookup array when it finds this False.
    ''' </summary>
    Private _hashTableBuilt As Boolean = False
    Private ReadOnly _seed As Integer
    Private ReadOnly _rnd As MathNet.Numerics.Random.MersenneTwister
    Private _totalOptions As Integer = 0
    ''' <summary>
    ''' Slot i, from 1 to _totalOptions, holds the result that owns it; slot 0 is unused.
    ''' </summary>
    Private _rollResult As Object()
    Private _rollResultUsed As Boolean()
    Public Enum ReturnTypeFromDB
        rt_Double
        rt_Integer
        rt_string
    End Enum

    ''' <summary>
    ''' VB turns Nothing into 0 for an Integer, so a seed of 0 or no argument gives a tick-count
    ''' seed rather than a seed of 0.
    ''' </summary>
    Public Function GetNewInstance(Optional seed As Integer = Nothing) As RandomGen
        If seed = Nothing Then
            Return New RandomGen()
        Else
            Return New RandomGen(seed)
        End If
    End Function

    Public Sub New()
        ' Seed exposes this value, so a run can be repeated by passing it to the other
        ' constructor.
        _seed = Environment.TickCount

        _rnd = New MathNet.Numerics.Random.MersenneTwister(_seed)

    End Sub

    Public Sub New(seed As Integer)
        _seed = seed
        _rnd = New MathNet.Numerics.Random.MersenneTwister(_seed)
    End Sub

    Private Class WeightedResult
        Public weightValue As Integer
        Public result As Object
    End Class

    Private Class DieRollCacheEntry
        Public numDice As Integer
        Public numFaces As Integer
        Public rollAdj As Integer
    End Class

    Public ReadOnly Property Seed As String
        Get
            Return _seed
        End Get
    End Property

    ''' <summary>
    ''' Each row adds one entry. Its weight is Val of weightField, so non-numeric text gives 0 and
    ''' the row is never picked. A resultField such as "a,b" joins both columns, so 3 and 7 become
    ''' "3,7"; with rt_Integer, Val stops at the comma and gives 3.
    ''' </summary>
    Public Sub addWeightedResultsFromDatabase(db As JalsaRix.Au.DataAccess.SQLite, table As String,
                                              weightField As String, resultField As String,
                                              Optional castResultAs As ReturnTypeFromDB = ReturnTypeFromDB.rt_string,
                                              Optional criteriaClause As String = "")

        Dim SQL = String.Format("select {0}, {1} from {2} ", weightField, resultField, table)
        If criteriaClause.Length > 0 Then
            SQL = String.Format("{0} where {1}", SQL, criteriaClause)
        End If

        For Each dr In db.loadDataListSQL(SQL)
            Dim weightValue As Integer = Val(dr(weightField))
            Dim result = Nothing
            If resultField.Contains(",") Then
                ' Multidimensional value
                Dim lstFlds As String() = resultField.Split(",")
                For Each key In lstFlds
                    result &= String.Format("{0},", dr(key))
                Next
                ' Drops the trailing comma left by the loop.
                result = Left(result, result.length - 1)
            Else
                result = dr(resultField) & ""
            End If

            Select Case castResultAs
                Case ReturnTypeFromDB.rt_Double
                    result = Val(result)
                Case ReturnTypeFromDB.rt_Integer
                    result = CInt(Val(result))
                Case ReturnTypeFromDB.rt_string
                    result = result
            End Select
            addWeightedResult(weightValue, result)
        Next
        ' Builds the lookup array now. When any weight is positive, the drawn result is thrown
        ' away but one value from the generator is used up.
        roll()
    End Sub

    Public Sub addWeightedResult(weightValue As Integer, result As Object)
        _lstPossibleResults.Add(New WeightedResult() With {.weightValue = weightValue, .result = result})
        _hashTableBuilt = False
    End Sub

    ''' <summary>
    ''' Next's upper bound is exclusive, so max + 1 makes both ends inclusive: randomRange(1, 6)
    ''' returns 1 to 6.
    ''' </summary>
    Public Function randomRange(min As Integer, max As Integer) As Integer
        Return _rnd.Next(min, max + 1)
    End Function

    Public Function range(min As Integer, max As Integer) As Integer
        Return _rnd.Next(min, max + 1)
    End Function
    ''' <summary>
    ''' Reads NdF, NdF+A or NdF-A and returns N rolls of 1 to F plus A. For example, "3d6+2" gives 3
    ''' dice, 6 faces, +2 and a result from 5 to 20. Only a lowercase d splits, and "d6" has Val("")
    ''' = 0 dice, so only the adjustment is returned.
    ''' </summary>
    Public Function rollFromDiceString(diceString As String) As Integer
        Dim numDice As Integer
        Dim numFaces As Integer
        Dim rollAdj As Integer
        If Not _dicDieRollCache.ContainsKey(diceString) Then
            ' parse the die type string into its components
            Dim lst = Split(diceString, "d")
            numDice = Val(lst(0))
            Dim flds As String = lst(1)
            If flds.Contains("+") Then
                numFaces = Val(flds.Split("+")(0))
                rollAdj = Val(flds.Split("+")(1))
            ElseIf flds.Contains("-") Then
                numFaces = flds.Split("-")(0)
                rollAdj = -Val(flds.Split("-")(1))
            Else
                numFaces = Val(flds)
                rollAdj = 0
            End If

            _dicDieRollCache.Add(diceString, New DieRollCacheEntry() With {.numDice = numDice, .numFaces = numFaces, .rollAdj = rollAdj})
        Else
            numDice = _dicDieRollCache(diceString).numDice
            numFaces = _dicDieRollCache(diceString).numFaces
            rollAdj = _dicDieRollCache(diceString).rollAdj
        End If
        ' now roll the dice
        Dim diceTotal = 0
        For die = 1 To numDice
            diceTotal += _rnd.Next(1, numFaces + 1)
        Next

        Return diceTotal + rollAdj
    End Function

    ''' <summary>
    ''' Returns the owner of a uniformly chosen slot, so each result's chance is its weight over the
    ''' total: weights 2 and 3 give 40% and 60%.
    ''' </summary>
    Public Function roll() As Object
        If Not _hashTableBuilt Then
            buildHashTable()
            _hashTableBuilt = True
        End If
        ' An empty table, or one whose weights are all 0, has no slot to pick.
        If _totalOptions = 0 Then Return Nothing
        ' now spin the wheel
        Dim rollOption As Integer = _rnd.Next(1, _totalOptions + 1)
        Return _rollResult(rollOption)
    End Function

    Private Sub buildHashTable()
        ' The key is the JSON of the whole weighted list, so a cached array matches only the same
        ' results with the same weights in the same order.
        Dim key As String = String.Format("rnd_{0}", JsonConvert.SerializeObject(_lstPossibleResults))
        If Not GlobalCache.exists(key) Then
            ' figure out how many options we can cover
            _totalOptions = 0
            For Each itm In _lstPossibleResults
                _totalOptions += itm.weightValue
            Next

            ' An upper bound of _totalOptions gives slots 0 through _totalOptions.
            ReDim _rollResult(_totalOptions)
            ReDim _rollResultUsed(_totalOptions)
            ' now populate the array
            Dim walkpos As Integer = 0
            Dim rndResultPos As Integer = 0
            For Each itm In _lstPossibleResults
                ' Weights 2 for A and 3 for B fill slots 1-2 with A and slots 3-5 with B; a weight
                ' of 0 adds no slot.
                For loopNbr = 1 To itm.weightValue
                    rndResultPos += 1
                    _rollResult(rndResultPos) = itm.result
                    _rollResultUsed(walkpos) = True
                Next
            Next
            GlobalCache.add(key, _rollResult)
        Else
            _rollResult = GlobalCache.fetch(key)
            ' Length - 1 recovers the total because slot 0 is unused, so a cached 6-element array
            ' gives 5 options.
            ReDim _rollResultUsed(_rollResult.Length - 1)
            _totalOptions = _rollResult.Length - 1
        End If
    End Sub

    ''' <summary>
    ''' Draws normal samples from the seeded generator; min = max = 0 means unbounded, otherwise
    ''' samples are redrawn until in range, then adj is added and clamped. Example: sample 14.5, adj
    ''' 1, max 15 returns 15.
    ''' </summary>
    Public Function RandomStdDevMean(mean As Double, stdDev As Double, Optional min As Double = 0, Optional max As Double = 0, Optional adj As Double = 0) As Double
        Dim dValue As Double = 0
        Do
            dValue = MathNet.Numerics.Distributions.Normal.Sample(_rnd, mean, stdDev)
            If min = 0 AndAlso max = 0 Then
                Exit Do
            End If
        Loop Until dValue >= min AndAlso dValue <= max

        If min = 0 AndAlso max = 0 Then
            ' Return the raw roll + the adjustment
            Return dValue + adj
        ElseIf dValue + adj > max Then
            Return max
        ElseIf dValue + adj < min Then
            Return min
        End If

        Return dValue + adj
    End Function
    ''' <summary>
    ''' Picks n distinct positions and redraws any position already taken, so items come back in
    ''' random order and no position is used twice. Asking for more than lst.Count returns every
    ''' item shuffled, or Nothing when extactAllIfNotEnough is False.
    ''' </summary>
    Public Function extractFromList(Of T)(lst As List(Of T), n As Integer, Optional extactAllIfNotEnough As Boolean = True) As List(Of T)
        Dim lstReturn As New List(Of T)
        Dim dicAlreadyGot As New Dictionary(Of Integer, Boolean)
        If n > lst.Count Then
            If extactAllIfNotEnough Then
                n = lst.Count
            Else
                Return Nothing
            End If
        End If
        Dim num As Integer = 0
        Do While num <> n
            ' Only an unused position ends a pass, so redraws become more frequent as fewer
            ' positions remain.
            Dim pos As Integer = randomRange(0, lst.Count - 1)
            If dicAlreadyGot.ContainsKey(pos) Then
                Continue Do
            End If
            lstReturn.Add(lst(pos))
            dicAlreadyGot.Add(pos, True)
            num += 1
        Loop
        Return lstReturn
    End Function
End Class
End Namespace
