Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml
Imports Xunit

Public Class TelleViaTests

    Private Const W As String = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"

    ' DocumentToGenerate's constructor registers the instance in TellaNo.moGarbage, and TellaNo holds a
    ' WPF-typed field that Mono cannot load; the instance is made without running that constructor.
    Private Shared Function NewDoc(sFieldsXml As String) As TelleVia.DocumentToGenerate
        Dim oDTG = CType(FormatterServices.GetUninitializedObject(GetType(TelleVia.DocumentToGenerate)), TelleVia.DocumentToGenerate)
        oDTG.TempFile = "precedent.docx"
        oDTG.Fields = New XmlDocument
        oDTG.Fields.LoadXml(sFieldsXml)
        Return oDTG
    End Function

    ' XMLProcessor checks the part through GarlaZo.NetworkSecurity; with folder security off (as its
    ' settings screen sets it) no KHData connection is opened, which Mono cannot do.
    Public Sub New()
        GarlaZo.NetworkSecurity.UseClientDocumentFolderSecurity = False
        GarlaZo.NetworkSecurity.UsePrecedentsFolderSecurity = False
    End Sub

    <Fact>
    Public Sub DocxFieldsAreCollectedParsedAndFilled()
        Dim sPath As String = Path.Combine(Path.GetTempPath(), "tv_" & Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(sPath, "<w:document xmlns:w=""" & W & """><w:body>" &
            "<w:p><w:r><w:t>Dear [UDF:Client Name], re {mat:code}</w:t></w:r></w:p>" &
            "<w:p><w:r><w:t>[udf:parts] end</w:t></w:r></w:p>" &
            "<w:p><w:r><w:t>split [udf:Cl</w:t></w:r><w:r><w:t>ient]</w:t></w:r></w:p></w:body></w:document>")
        Try
            ' Collect pass (ParseItems Nothing), as ReadDocXRuns runs it: ids are lower-cased and each
            ' udf: sub-expression is registered too.
            Dim oDTG = NewDoc("<Fields/>")
            Dim oCollect As New TelleVia.XMLProcessor With {.oDTG = oDTG, .sPath = sPath}
            oCollect.ProcessXMLFields()
            Dim oParse As New TelleVia.UDFParsing
            oParse.BuildParseItemList(New List(Of TelleVia.DocumentToGenerate) From {oDTG})
            Assert.Equal(New String() {"udf:client name", "udf:client", "udf:parts", "mat:code"}, oParse.ParseItems.Keys.ToArray())

            ' Fill pass, as InsertDocXRuns runs it, with the values the database would give.
            oParse.ParseItems("udf:client name").sValue = "Jane" & vbCrLf & "Doe"
            oParse.ParseItems("udf:client name").sDocNaming = "Doe"
            oParse.ParseItems("mat:code").sValue = "M1"
            oParse.ParseItems("udf:parts").sValue = "one_splitpar_two"
            Dim oFill As New TelleVia.XMLProcessor With {.oDTG = oDTG, .sPath = sPath, .ParseItems = oParse.ParseItems}
            oFill.ProcessXMLFields()
            Assert.True(oFill.Save())

            Dim oOut As New XmlDocument
            oOut.Load(sPath)
            Dim oMgr As New XmlNamespaceManager(oOut.NameTable)
            oMgr.AddNamespace("w", W)
            Dim oParas = oOut.SelectNodes("//w:p", oMgr)
            ' CRLF in a value becomes w:br between two w:t.
            Assert.Equal("Dear Jane|br|Doe, re M1", String.Join("|", oParas(0).SelectNodes("w:r/*", oMgr).Cast(Of XmlElement).Select(Function(e) If(e.LocalName = "br", "br", e.InnerText))))
            ' _splitpar_ splits the paragraph in two; a field split across runs is left as it is.
            Assert.Equal(New String() {"one", "two end", "split [udf:Client]"}, Enumerable.Range(1, 3).Select(Function(i) oParas(i).InnerText).ToArray())
            Assert.Equal("Doe", oDTG.DocNaming)
        Finally
            File.Delete(sPath)
        End Try
    End Sub

    ' A multi-select contact field ("#@&?") is met as the field and again as its LCN: part, here twice:
    ' the collect pass finds the Field already added and keeps one, so its contacts are asked for once.
    <Fact>
    Public Sub CollectAddsAFieldWithAmpersandOnce()
        Dim sPath As String = Path.Combine(Path.GetTempPath(), "tv_" & Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(sPath, "<w:document xmlns:w=""" & W & """><w:body><w:p><w:r><w:t>[lcn:name#@&amp;?] and [lcn:name#@&amp;?]</w:t></w:r></w:p></w:body></w:document>")
        Try
            Dim oDTG = NewDoc("<Fields/>")
            Dim oCollect As New TelleVia.XMLProcessor With {.oDTG = oDTG, .sPath = sPath}
            oCollect.ProcessXMLFields()
            Assert.Equal(New String() {"lcn:name#@&?"}, oDTG.Fields.SelectNodes("Fields/Field").Cast(Of XmlElement).Select(Function(e) e.GetAttribute("id")).ToArray())
        Finally
            File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub AggregateFieldsAddSubFieldsFirstAndEachIdOnce()
        Dim sAgg As String = "<Field id=""agg""><SubFields><Field id=""can:a.name#01 ""/><Field id=""mat:code""/></SubFields></Field>"
        Dim oParse As New TelleVia.UDFParsing
        oParse.BuildParseItemList(New List(Of TelleVia.DocumentToGenerate) From {
            NewDoc("<Fields><Field id=""mat:code""/>" & sAgg & "</Fields>"), NewDoc("<Fields>" & sAgg & "</Fields>")})
        Assert.Equal(New String() {"mat:code", "can:a.name#01", "agg"}, oParse.ParseItems.Keys.ToArray())
        Assert.Equal("*aggregate*", oParse.ParseItems("agg").sPrompt)
        Assert.StartsWith("<SubFields>", oParse.ParseItems("agg").sValue)
        Assert.Null(oParse.ParseItems("mat:code").sPrompt)
    End Sub

    <Fact>
    Public Sub SysRunParametersBecomeNumberedParseItems()
        Dim oRuns As New List(Of TelleVia.SysRunEntry) From {
            New TelleVia.SysRunEntry With {.Parameters = "/x can:abc.def#12xyz"},
            New TelleVia.SysRunEntry With {.Parameters = "lcn:clname#03 /q"},
            New TelleVia.SysRunEntry With {.Parameters = "mat:code"},
            New TelleVia.SysRunEntry With {.Parameters = " 'C:\a:b' "},
            New TelleVia.SysRunEntry With {.Parameters = "plain"}}
        Dim oParse As New TelleVia.UDFParsing
        oParse.ParseSettings.SysRuns = oRuns
        oParse.BuildSysRunParseItemList()

        Assert.Equal(New String() {"can:name.def#121", "lcn:clnamecon#032", "mat:code3"}, oParse.ParseItems.Keys.ToArray())
        Assert.Equal("/x nam:abcxyz", oParse.ParseItems("can:name.def#121").ActualName)
        Assert.Equal("lcn:clname /q", oParse.ParseItems("lcn:clnamecon#032").ActualName)
        Assert.Equal("mat:code3", oParse.ParseItems("mat:code3").RetrievalCode)
        ' Quoted parameters are unquoted in place and add no item.
        Assert.Equal("C:\a:b", oRuns(3).Parameters)
    End Sub

    ' ResCode and TellaNo hold WPF-typed fields that Mono cannot load, so the statements and the debt breakdown
    ' template are read here the way those two read them: base name "<assembly>.SQL", and the manifest resource
    ' whose name holds "revenuedebtbreakdown.xml".
    Private Shared ReadOnly TelleViaAssembly As Reflection.Assembly = GetType(TelleVia.XMLProcessor).Assembly

    ' KHData runs what DBCode hands it as a stored procedure ("{ CALL name( ?, ? ) }"), so each statement is a name.
    <Fact>
    Public Sub EveryIdDBCodeRunsHasAProcedure()
        Dim sRoot As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(sRoot, "Enterprise.sln"))
            sRoot = Path.GetDirectoryName(sRoot.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim oIds As New SortedSet(Of String)
        For Each sDir In {"015_TelleVia", "007_TelleVia"}
            For Each sFile In Directory.GetFiles(Path.Combine(sRoot, sDir, "src"), "*.vb")
                For Each oMatch As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(File.ReadAllText(sFile), "DBCode\.\w+\(""(\w+)""")
                    oIds.Add(oMatch.Groups(1).Value)
                Next
            Next
        Next
        Assert.Contains("XMLGetCaseFields", oIds)
        Dim oRes As New Resources.ResourceManager(TelleViaAssembly.GetName().Name & ".SQL", TelleViaAssembly)
        For Each sId In oIds
            Assert.Matches("^\[dbo\]\.\[ky_\w+\]$", If(oRes.GetString(sId), sId & ": none"))
        Next
    End Sub

    ' The cells ProcessRevenueDebtBreakdown fills, reached as it reaches them: the table of the second child's body,
    ' rows 3 (per tax) and 4 (total), cell -> second child (w:p) -> second child (w:r) -> w:t text.
    <Fact>
    Public Sub DebtBreakdownTemplateHoldsTheCellsTheFillReads()
        Dim sName As String = TelleViaAssembly.GetManifestResourceNames().First(Function(s) s.IndexOf("revenuedebtbreakdown.xml") > -1)
        Dim oDoc As New XmlDocument
        Using oReader As New StreamReader(TelleViaAssembly.GetManifestResourceStream(sName))
            oDoc.LoadXml(oReader.ReadToEnd())
        End Using
        Dim oMgr As New XmlNamespaceManager(oDoc.NameTable)
        oMgr.AddNamespace("w", W)
        Dim oTable As XmlNode = oDoc.ChildNodes.Item(1).SelectSingleNode("w:body", oMgr).SelectSingleNode("w:tbl", oMgr)
        Dim fCell = Function(nRow As Integer, nCell As Integer) oTable.ChildNodes.Item(nRow).ChildNodes.Item(nCell).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0).InnerText
        For Each nRow In {3, 4}
            Assert.Equal(New String() {"@amountplusminus@amount", "@interestplusminus@interest", "@totalplusminus@total"}, {fCell(nRow, 3), fCell(nRow, 4), fCell(nRow, 5)})
        Next
        Assert.All({0, 1, 2}, Sub(n) Assert.NotEmpty(fCell(3, n)))
    End Sub

End Class
