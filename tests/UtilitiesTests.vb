Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports JalsaRix.Au.DataAccess
Imports JalsaRix.GameUtils
Imports JalsaRix.MiscUtils

''' <summary>One class, so the users of the process-wide GlobalCache never run side by side.</summary>
Public Class UtilitiesTests
    <Fact>
    Public Sub RandomGenRollsWeightedTablesDiceAndRanges()
        ' The loot table is created and filled through the same connection, so the weighted roll
        ' below reads only these three rows.
        Using db As New SQLite()
            db.executeSQL("create table loot (w integer, item text, qty integer)")
            db.Execute("insert into loot values (@w, @i, @q)", SQLite.ToParams("w", 3, "i", "gold", "q", 5))
            db.Execute("insert into loot values (@w, @i, @q)", SQLite.ToParams("w", 1, "i", "gem", "q", 1))
            db.Execute("insert into loot values (@w, @i, @q)", SQLite.ToParams("w", 9, "i", "cursed", "q", 0))
            Dim table As New RandomGen(42)
            Assert.Equal("42", table.Seed)
            ' The "qty > 0" filter drops the cursed row despite its weight of 9, leaving gold at
            ' weight 3 and gem at weight 1. The two listed columns come back joined by a comma, as
            ' in "gold,5".
            table.addWeightedResultsFromDatabase(db, "loot", "w", "item,qty", RandomGen.ReturnTypeFromDB.rt_string, "qty > 0")
            Dim gold = Enumerable.Range(0, 4000).Count(Function(i) table.roll() = "gold,5")
            ' Gold's share is 3 of a total weight of 4, so about 0.75 × 4000 = 3000 of the 4000
            ' rolls are expected to be gold; the range allows 200 either way.
            Assert.InRange(gold, 2800, 3200)
            Dim empty As New RandomGen(42)
            ' No row has qty above 99, so this table stays empty and a roll on it gives Nothing
            ' rather than throwing.
            empty.addWeightedResultsFromDatabase(db, "loot", "w", "item", RandomGen.ReturnTypeFromDB.rt_string, "qty > 99")
            Assert.Null(empty.roll())
        End Using

        ' b is made from a with the same seed 7, so both are expected to produce the same sequence
        ' of dice.
        Dim a As New RandomGen(7), b As RandomGen = a.GetNewInstance(7)
        Dim dice = Enumerable.Range(0, 50).Select(Function(i) a.rollFromDiceString("2d6+3")).ToList()
        Assert.Equal(dice, Enumerable.Range(0, 50).Select(Function(i) b.rollFromDiceString("2d6+3")))
        ' 2d6+3 runs from 2 + 3 = 5 to 12 + 3 = 15, and 1d4-1 below runs from 0 to 3.
        Assert.All(dice, Sub(d) Assert.InRange(d, 5, 15))
        Assert.All(Enumerable.Range(0, 50), Sub(i) Assert.InRange(a.rollFromDiceString("1d4-1"), 0, 3))
        ' After 200 draws, every value from 1 to 3 is expected to appear, so randomRange includes
        ' both of its bounds.
        Assert.Equal({1, 2, 3}, Enumerable.Range(0, 200).Select(Function(i) a.randomRange(1, 3)).Distinct().OrderBy(Function(n) n))
        Assert.InRange(a.RandomStdDevMean(50, 10, 45, 55), 45.0, 55.0)
        Assert.Equal(55.0, a.RandomStdDevMean(50, 10, 45, 55, 20))
        Dim c As New RandomGen(3), c2 As New RandomGen(3)
        ' Two generators seeded with 3 must give the same pair of normal samples.
        Assert.Equal({c.RandomStdDevMean(50, 10), c.RandomStdDevMean(50, 10)}, {c2.RandomStdDevMean(50, 10), c2.RandomStdDevMean(50, 10)})
        ' A range that few samples fall in is drawn into, not waited on forever.
        Dim narrow = Task.Run(Function() c.RandomStdDevMean(50, 10, 50, 50.001))
        ' The ten-second timeout turns a retry loop that never ends into a failed assertion
        ' instead of a hung test run.
        Assert.True(narrow.Wait(10000), "no sample in range")
        Assert.InRange(narrow.Result, 50.0, 50.001)

        Dim names As New List(Of String) From {"a", "b", "c", "d", "e"}
        Dim picked = a.extractFromList(names, 3)
        ' The three picks are distinct and all come from names.
        Assert.Equal(3, picked.Distinct().Intersect(names).Count())
        Assert.Equal(5, a.extractFromList(names, 9).Count)
        Assert.Null(a.extractFromList(names, 9, False))
    End Sub

    <Fact>
    Public Sub ThePageAPIRollsOnlyOnTheTableItIsGiven()
        Dim api As New API
        api.randomInit(5)
        Assert.Equal("a", api.randomProb("[{""prob"":100,""result"":""a""}]"))
        For i = 1 To 20
            ' The entry with weight 2 wins every roll when the only other entry has weight 0, so
            ' the weights act relative to each other and the result always comes from the table
            ' passed in.
            Assert.Equal("b", api.randomProb("[{""prob"":2,""result"":""b""},{""prob"":0,""result"":""c""}]"))
        Next
        Assert.InRange(api.randomRange(2, 4), 2, 4)
    End Sub

    <Fact>
    Public Sub XMLConfigReaderLooksUpFractionalRangesAndRollsTables()
        Dim file = Path.Combine(NewFolder(), "game.xml")
        System.IO.File.WriteAllText(file,
            "<config><damage><band RangeMin=""0"" RangeMax=""9.5"" mult=""1.5"">low</band><band RangeMin=""9.5"" RangeMax=""20"" mult=""2"">high</band></damage>" &
            "<loot><probability weight=""1"" result=""sword""/><probability weight=""0"" result=""null""/></loot>" &
            "<names><name>Ann</name><name>Bob</name></names></config>")
        Dim cfg As New XMLConfigReader(file)
        Assert.Equal(1.5, cfg.getAttributeValueByRangeLookup("damage/band", 5, "mult"))
        Assert.Equal("high", cfg.getNodeValueByRangeLookup("Damage/Band", 15, XMLConfigReader.ReturnTypeFromXML.rt_string))
        Assert.Null(cfg.getNodeValueByRangeLookup("damage/band", 25))
        ' The entry with weight 0 is never chosen, so every roll gives sword.
        Assert.Equal("sword", cfg.getProbabilityRoll("loot/probability", XMLConfigReader.ReturnTypeFromXML.rt_string))
        Assert.Contains(CStr(cfg.getRandomValueFromTable("names/name", XMLConfigReader.ReturnTypeFromXML.rt_string)), {"Ann", "Bob"})
        ' band[2] uses XPath's 1-based index to pick the second band, and its mult of "2" comes
        ' back as an Integer.
        Assert.Equal(2, cfg.getAllAttributes("damage/band[2]", XMLConfigReader.ReturnTypeFromXML.rt_Integer)("mult"))
        Assert.Null(cfg.getAllAttributes("armour"))
    End Sub

    <Fact>
    Public Sub GlobalCacheFlushesByAPartOfTheKeyInAnyCase()
        GlobalCache.add("ut_cache_a", 1)
        GlobalCache.add("UT_CACHE_b", 2)
        GlobalCache.add("ut_kept", 3)
        ' Adding an existing key replaces its value, so fetch returns 4 and not 1.
        GlobalCache.add("ut_cache_a", 4)
        Assert.Equal(4, GlobalCache.fetch("ut_cache_a"))
        ' The partial key matches regardless of case, so both ut_cache_a and UT_CACHE_b are
        ' removed while ut_kept stays.
        GlobalCache.flushByPartialKey("Ut_Cache")
        Assert.False(GlobalCache.exists("ut_cache_a") OrElse GlobalCache.exists("UT_CACHE_b"))
        Assert.Equal(3, GlobalCache.fetch("ut_kept"))
        Assert.Null(GlobalCache.fetch("ut_cache_a"))
    End Sub

    <Fact>
    Public Sub JsonValuesAndTheDataTablesPayload()
        Dim json As New JSONUtils
        Dim hero = json.Deserialize("{""hp"":12,""name"":""Ann""}")
        ' A JSON integer is read back as Long. A key that is absent, like mp, gives the supplied
        ' default.
        Assert.Equal(12L, json.getValue(Of Long)(hero, "hp"))
        Assert.Equal(3, json.getValue(Of Integer)(hero, "mp", 3))
        Dim payload = json.Serialize(MiscUtils.DataTable.MakeDataTableAJAXPayload(New List(Of Integer) From {1, 2}))
        Assert.Contains(vbLf, payload)
        ' The serializer indents its output, so whitespace is removed before the payload is
        ' compared.
        Assert.Equal("{""data"":[1,2]}", Regex.Replace(payload, "\s", ""))
    End Sub

    <Fact>
    Public Sub AppConfigReadsTheProgramsAppSettings()
        Assert.Equal("hello", AppConfig.getSetting("ut_greeting"))
        Assert.Equal("", AppConfig.getSetting("ut_missing"))
        Assert.Equal("fallback", AppConfig.getSetting("ut_empty", "fallback"))
        Assert.Equal("hello", AppConfig.getSetting("ut_greeting", "fallback"))
    End Sub

    <Fact>
    Public Sub AjaxUrisSplitIntoApiAndMethod()
        Dim api As String = Nothing, method As String = Nothing
        Dim ajax As New AjaxUtils
        ajax.getAPIInfo("v1/Users/Get", api, method)
        Assert.Equal(("v1/users", "get"), (api, method))
        ajax.getAPIInfo("Ping", api, method)
        Assert.Equal(("", "ping"), (api, method))
    End Sub

    <Fact>
    Public Sub LogicUtilsClampAndCompareRatios()
        Assert.Equal(10, LogicUtils.putInRange(15, 0, 10))
        Assert.Equal(0.0, LogicUtils.putInRange(-0.5, 0.0, 1.0))
        ' 80 / 100 = 0.8, which meets a 0.8 ratio but falls short of 0.9.
        Assert.True(LogicUtils.numbersAreWithinRange(0.8, 100, 80))
        Assert.False(LogicUtils.numbersAreWithinRange(0.9, 80, 100))
        Dim diff As Decimal
        ' The difference (100 − 80) / 100 = 0.2 is within the 0.25 tolerance and is returned
        ' through diff.
        Assert.True(LogicUtils.numbersAreWithinRangeWithPctDiff(0.25, 100, 80, diff))
        Assert.Equal(0.2D, diff)
        Assert.False(LogicUtils.numbersAreWithinRangeWithPctDiff(0.5, -5, 0, diff))
    End Sub
End Class
