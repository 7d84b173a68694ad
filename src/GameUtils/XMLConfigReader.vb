' Reads game settings from a markup file parsed with HtmlAgilityPack and answers XPath queries
' against it. Every public lookup first normalises its path by prefixing "//" and lowercasing it.
' It then either picks the first node whose RangeMin..RangeMax span holds a number, collects one
' node's attributes, or builds a weighted random table from all matching nodes. Random tables are
' built once per normalised path and kept in a shared cache, so the cast type and document in
' effect at the first call fix the results for later calls.
Imports HtmlAgilityPack
Imports JalsaRix.MiscUtils
Namespace GameUtils
Public Class XMLConfigReader


    Private ReadOnly _doc As New HtmlAgilityPack.HtmlDocument
    Private _documentNode As HtmlNode = Nothing
    ''' <summary>
    ''' Cache of random tables keyed by the normalised path, filled and read by both
    ''' getProbabilityRoll and getRandomValueFromTable; load never clears it, so a path first built
    ''' from an earlier file keeps its old table.
    ''' </summary>
    Private ReadOnly _dicProbs As Dictionary(Of String, RandomGen) = New Dictionary(Of String, RandomGen)

    Sub New(fil As String)
        load(fil)
    End Sub
    ''' <summary>
    ''' Replaces the parsed content and refreshes the root node that every lookup queries.
    ''' </summary>
    Public Sub load(fil As String)
        _doc.Load(fil)
        _documentNode = _doc.DocumentNode
    End Sub

    Public Enum ReturnTypeFromXML
        rt_Double
        rt_Integer
        rt_string
    End Enum

    ''' <summary>
    ''' Returns an attribute of the first matched node, in document order, with RangeMin &lt;=
    ''' lookupValue &lt;= RangeMax, both bounds inclusive; for example lookupValue 30 with
    ''' RangeMin="20" RangeMax="30" matches. Missing bounds read as 0 through Val, so a node without
    ''' them matches only a lookup of 0. Returns Nothing when no node matches.
    ''' </summary>
    Public Function getAttributeValueByRangeLookup(nodesPath As String, lookupValue As Double, attributeName As String,
        Optional castReturnType As ReturnTypeFromXML = ReturnTypeFromXML.rt_Double) As Object

        If Not nodesPath.StartsWith("//") Then
            nodesPath = String.Format("//{0}", nodesPath)
        End If
        nodesPath = nodesPath.ToLower()

        Dim xn As HtmlNodeCollection = _documentNode.SelectNodes(nodesPath)
        Dim xnret As HtmlNode = Nothing
        For Each xnd As HtmlNode In xn
            If Val(xnd.GetAttributeValue("RangeMin", "")) <= lookupValue AndAlso Val(xnd.GetAttributeValue("RangeMax", "")) >= lookupValue Then
                xnret = xnd
                Exit For
            End If
        Next
        If xnret IsNot Nothing Then
            Select Case castReturnType
                Case ReturnTypeFromXML.rt_Double
                    ' Val reads the leading number and gives 0 for empty or non-numeric text, so
                    ' "12px" becomes 12.
                    Return Val(xnret.GetAttributeValue(attributeName, "") & "")
                Case ReturnTypeFromXML.rt_Integer
                    ' CInt rounds half to even, so "2.5" gives 2 and "3.5" gives 4; a value beyond
                    ' Integer range throws OverflowException.
                    Return CInt(Val(xnret.GetAttributeValue(attributeName, "") & ""))
                Case ReturnTypeFromXML.rt_string
                    Return xnret.GetAttributeValue(attributeName, "")
            End Select
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Same inclusive range search as getAttributeValueByRangeLookup, but converts the matched
    ''' node's inner text instead of an attribute.
    ''' </summary>
    Public Function getNodeValueByRangeLookup(nodesPath As String, lookupValue As Double,
       Optional castReturnType As ReturnTypeFromXML = ReturnTypeFromXML.rt_Double) As Object

        If Not nodesPath.StartsWith("//") Then
            nodesPath = String.Format("//{0}", nodesPath)
        End If
        nodesPath = nodesPath.ToLower()


        Dim xn As HtmlNodeCollection = _documentNode.SelectNodes(nodesPath)
        Dim xnret As HtmlNode = Nothing
        For Each xnd As HtmlNode In xn
            If Val(xnd.GetAttributeValue("RangeMin", "")) <= lookupValue AndAlso Val(xnd.GetAttributeValue("RangeMax", "")) >= lookupValue Then
                xnret = xnd
                Exit For
            End If
        Next
        If xnret IsNot Nothing Then
            Select Case castReturnType
                Case ReturnTypeFromXML.rt_Double
                    Return Val(xnret.InnerText & "")
                Case ReturnTypeFromXML.rt_Integer
                    Return CInt(Val(xnret.InnerText & ""))
                Case ReturnTypeFromXML.rt_string
                    Return xnret.InnerText
            End Select
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Each matched node adds one entry to a RandomGen. Its value is the result attribute, or the
    ''' inner text when that attribute is empty, and its weight is the weight attribute through Val
    ''' and CInt, so a missing weight gives 0. The table is built on the first call for a path and
    ''' then reused, so castRollResult only takes effect on that first call.
    ''' </summary>
    Public Function getProbabilityRoll(nodesPath As String,
                                       Optional castRollResult As ReturnTypeFromXML = ReturnTypeFromXML.rt_Double) As Object

        '<percentages rollType="queryFromHotspotActors" >
        '         <probability weight="60" result="null"/><!--nothing-->
        '        <probability weight="10" result="protesters"/>
        '        <probability weight="30" result="mercenaries"/>


        If Not nodesPath.StartsWith("//") Then
            nodesPath = String.Format("//{0}", nodesPath)
        End If
        nodesPath = nodesPath.ToLower()

        Dim rg As RandomGen = Nothing
        If Not _dicProbs.ContainsKey(nodesPath) Then
            rg = New RandomGen


            Dim xn As HtmlNodeCollection = _documentNode.SelectNodes(nodesPath)
            For Each xnd As HtmlNode In xn

                Dim resultValue As Object = Nothing
                Dim rv As String = xnd.GetAttributeValue("result", "")
                If rv.Length = 0 Then
                    rv = xnd.InnerText
                End If
                Select Case castRollResult
                    Case ReturnTypeFromXML.rt_Double
                        ' With rt_Double a textual result such as "null" converts to 0, while
                        ' rt_string keeps the text.
                        resultValue = Val(rv & "")
                    Case ReturnTypeFromXML.rt_Integer
                        resultValue = CInt(Val(rv & ""))
                    Case ReturnTypeFromXML.rt_string
                        resultValue = rv
                End Select

                rg.addWeightedResult(CInt(Val(xnd.GetAttributeValue("weight", "") & "")), resultValue)
            Next
            _dicProbs.Add(nodesPath, rg)
        Else
            rg = _dicProbs(nodesPath)
        End If
        Return rg.roll()
    End Function

    ''' <summary>
    ''' Gives every matched node's inner text the same weight of 5 and rolls the resulting table. It
    ''' shares the cache with getProbabilityRoll, so a path used with both methods returns whichever
    ''' table was built first.
    ''' </summary>
    Public Function getRandomValueFromTable(nodesPath As String,
                                       Optional castRollResult As ReturnTypeFromXML = ReturnTypeFromXML.rt_Double) As Object

        '<percentages rollType="queryFromHotspotActors" >
        '        <probability>protesters</probability>
        '        <probability>mercenaries</probability>
        '        <probability>police</probability>


        If Not nodesPath.StartsWith("//") Then
            nodesPath = String.Format("//{0}", nodesPath)
        End If
        nodesPath = nodesPath.ToLower()

        Dim rg As RandomGen = Nothing
        If Not _dicProbs.ContainsKey(nodesPath) Then
            rg = New RandomGen

            Dim xn As HtmlNodeCollection = _documentNode.SelectNodes(nodesPath)
            For Each xnd As HtmlNode In xn

                Dim resultValue As Object = Nothing
                Dim rv As String = xnd.InnerText
                Select Case castRollResult
                    Case ReturnTypeFromXML.rt_Double
                        resultValue = Val(rv & "")
                    Case ReturnTypeFromXML.rt_Integer
                        resultValue = CInt(Val(rv & ""))
                    Case ReturnTypeFromXML.rt_string
                        resultValue = rv
                End Select

                rg.addWeightedResult(5, resultValue)
            Next
            _dicProbs.Add(nodesPath, rg)
        Else
            rg = _dicProbs(nodesPath)
        End If
        Return rg.roll()
    End Function

    Public Function getAllAttributes(nodesPath As String,
                                       Optional castAttrValues As ReturnTypeFromXML = ReturnTypeFromXML.rt_Double) As Dictionary(Of String, Object)
        Dim dic As New Dictionary(Of String, Object)

        If Not nodesPath.StartsWith("//") Then
            nodesPath = String.Format("//{0}", nodesPath)
        End If
        nodesPath = nodesPath.ToLower()

        Dim xn As HtmlNodeCollection = _documentNode.SelectNodes(nodesPath)
        ' Only the first matched node is read, and a path matching nothing returns Nothing rather
        ' than an empty dictionary.
        Dim node As HtmlNode = If(xn IsNot Nothing AndAlso xn.Count > 0, xn(0), Nothing)
        If node IsNot Nothing Then
            For Each xattr As HtmlAttribute In node.Attributes
                Dim resultValue As Object = Nothing
                Dim rv As String = xattr.Value & ""
                Select Case castAttrValues
                    Case ReturnTypeFromXML.rt_Double
                        resultValue = Val(rv & "")
                    Case ReturnTypeFromXML.rt_Integer
                        resultValue = CInt(Val(rv & ""))
                    Case ReturnTypeFromXML.rt_string
                        resultValue = rv
                End Select
                ' If an attribute name appears twice on the node, the first value is kept.
                If Not dic.ContainsKey(xattr.Name) Then
                    dic.Add(xattr.Name, resultValue)
                End If
            Next

        Else
            Return Nothing
        End If
        Return dic
    End Function

End Class

End Namespace
