Imports J2BasePI
Imports J2_BRILADEX_PP_PI
Imports NORVORA.J2Errors
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes a new instance for each test, so TempDir, Setting and Updates start fresh, and
''' Dispose deletes the folder afterwards; the assembly attribute above runs the tests one at a
''' time.
''' </summary>
Public Class PITests
    Implements IDisposable

    Private ReadOnly TempDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ' The "General" setting as the host keeps it.
    Private Setting As String
    ''' <summary>
    ''' Counts Update actions, letting tests check whether the plug-in wrote its setting back.
    ''' </summary>
    Private Updates As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(TempDir, True)
    End Sub

    ' The plug-in joined as a host joins it: its setting is read from and written to Setting.
    Private Function NewPlugin() As PI
        Dim oPlugin As New PI
        ' Any action other than Read is taken as a write, and the setting name is not checked.
        AddHandler oPlugin.SettingsAction, Sub(sender, e)
                                               If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.Read Then
                                                   e.SettingValue = Setting
                                               Else
                                                   Setting = e.SettingValue
                                                   Updates += 1
                                               End If
                                           End Sub
        Return oPlugin
    End Function

    ''' <summary>
    ''' Data goes through a real file because the plug-in refuses a non-.xml extension and a stream
    ''' not backed by a file, as Import_RefusesWhatItCannotProcess shows.
    ''' </summary>
    Private Function Import(oPlugin As PI, Data As XElement, Optional FileName As String = "stock.xml") As Dictionary(Of String, XElement)
        Dim sFile As String = Path.Combine(TempDir, FileName)
        Data.Save(sFile)
        Using oReader As New StreamReader(sFile)
            Return oPlugin.PreProcessData(oReader, Nothing, "SUP1")
        End Using
    End Function

    Private Shared Function StockFile(Identifier As String, Row As XElement) As XElement
        ' B7, OLD and BIN are there so the tests can see the header backlink cleared, the supplier
        ' code replaced and the line location removed.
        Return <Import Source=<%= Identifier %>>
                   <Transaction>
                       <TransactionHeader><THBackLink>B7</THBackLink><THCSCode>OLD</THCSCode></TransactionHeader>
                       <TransactionLines><Line><Code>W1</Code><Location>BIN</Location></Line></TransactionLines>
                   </Transaction>
                   <StockBC><Row><Code>W1</Code></Row></StockBC>
                   <Stocks><%= Row %></Stocks>
               </Import>
    End Function

    <Fact>
    Public Sub Import_MapsPricesAndFillsDefaults_AndStoresTheFirstIdentifier()
        ' ImportSourceIdentifier is empty, so the import should store ACME; RRP 10 becomes
        ' StkSelling2 (10 + 2) × 1.1 = 13.2 and Selling1 5 becomes StkRRP (5 + 0) × 0.5 = 2.5.
        Setting = New clsPluginSettings With {.ImportRRP = enumSelectedPrice.SellingPrice2, .ImportRRPMarkupAmount = 2, .ImportRRPAdjustmentRatio = 1.1,
                                              .ImportSelling1 = enumSelectedPrice.RecommendedRetailPrice, .ImportSelling1AdjustmentRatio = 0.5,
                                              .NominalCOGSDefault = "5000", .NominalWIPDefault = "1300"}.SerializeToXML
        Dim Result = Import(NewPlugin(), StockFile("ACME", <Row><StkRRP>10</StkRRP><StkSelling1>5</StkSelling1><StkGroup>G</StkGroup>
                                                               <StkCateg>C</StkCateg><StkColour>R</StkColour><StkTaxCode>T1</StkTaxCode></Row>))

        ' The transaction comes back under the key Transaction2, and the key order is part of the
        ' check.
        Assert.Equal({"Transaction2", "StockBC", "Stocks"}, Result.Keys)
        Assert.Equal("ACME", clsPluginSettings.DeserializeFromXML(Setting).ImportSourceIdentifier)
        Dim Header = Result("Transaction2").<TransactionHeader>.Single
        Assert.Equal({"", "SUP1"}, {Header.<THBackLink>.Value, Header.<THCSCode>.Value})
        Dim Line = Result("Transaction2").<TransactionLines>.<Line>.Single
        Assert.Equal("W1", Line.@OrigBRILADEXRefCode)
        Assert.Empty(Line.<Location>)
        Assert.Equal("W1", Result("StockBC").<Row>.<Code>.Value)
        ' With groups off, StkGroup, StkCateg and StkColour are gone; StkPurchTaxCode is copied
        ' from StkTaxCode, and unset nominal defaults still appear as empty elements.
        Assert.Equal("StkTaxCode=T1 StkSelling2=13.2 StkRRP=2.5 StkPurchTaxCode=T1 StkNomCOGS=5000 StkNomIncome= StkNomAsset= StkNomWIP=1300",
                     String.Join(" ", Result("Stocks").<Row>.Single.Elements.Select(Function(e) e.Name.LocalName & "=" & e.Value)))
    End Sub

    <Fact>
    Public Sub Import_DefaultSettings_KeepPricesInPlace_AndGroupsWhenImported()
        ' The identifier already matches the file's Source, so no setting should be written and
        ' Updates must stay 0.
        Setting = New clsPluginSettings With {.ImportSourceIdentifier = "ACME", .ImportGroupsAndCategories = True}.SerializeToXML
        Dim Row = Import(NewPlugin(), StockFile("ACME", <Row><StkRRP>10</StkRRP><StkGroup>G</StkGroup><StkTaxCode>T1</StkTaxCode>
                                                            <StkPurchTaxCode>P2</StkPurchTaxCode></Row>))("Stocks").<Row>.Single
        ' A StkPurchTaxCode present in the row is kept rather than replaced by StkTaxCode.
        Assert.Equal({"10", "G", "P2"}, {Row.<StkRRP>.Value, Row.<StkGroup>.Value, Row.<StkPurchTaxCode>.Value})
        Assert.Empty(Row.<StkSelling1>)
        Assert.Equal(0, Updates)
    End Sub

    <Fact>
    Public Sub Import_RefusesWhatItCannotProcess()
        Setting = New clsPluginSettings With {.ImportSourceIdentifier = "ACME"}.SerializeToXML
        Dim oPlugin = NewPlugin()
        Dim Data = StockFile("ACME", <Row/>)
        ' A missing reader, a .txt file, a MemoryStream, a foreign Source, a plug-in with no
        ' SettingsAction handler and a setting read as Nothing each get their own exception.
        Assert.Throws(Of myAppException)(Function() oPlugin.PreProcessData(Nothing, Nothing, "SUP1"))
        Assert.Contains("'.txt'", Assert.Throws(Of NotImplementedException)(Function() Import(oPlugin, Data, "stock.txt")).Message)
        Using oReader As New StreamReader(New MemoryStream(Text.Encoding.UTF8.GetBytes(Data.ToString)))
            Assert.Contains("MemoryStream", Assert.Throws(Of NotImplementedException)(Function() oPlugin.PreProcessData(oReader, Nothing, "SUP1")).Message)
        End Using
        Assert.Contains("does not match", Assert.Throws(Of myAppException)(Function() Import(oPlugin, StockFile("OTHER", <Row/>))).Message)
        ' New PI has no handler attached, so its settings read goes unanswered.
        Assert.Contains("not handled", Assert.Throws(Of Exception)(Function() Import(New PI, Data)).Message)
        Setting = Nothing
        Assert.Contains("Could not get Settings", Assert.Throws(Of Exception)(Function() Import(oPlugin, Data)).Message)
    End Sub

    <Fact>
    Public Sub Identity_ComesFromTheBuiltAssembly()
        Dim oPlugin As New PI
        Dim oAssembly = GetType(PI).Assembly
        Assert.Equal(New Drawing.Size(32, 32), oPlugin.Logo.Size)
        Assert.Equal(oAssembly.GetName.Version, oPlugin.AboutVersion)
        Assert.Equal(Path.GetFullPath(oAssembly.Location), oPlugin.DLLFile)
    End Sub

    <Fact>
    Public Sub SettingsMenu_SavesOnlyWhenTheGridIsConfirmed()
        Setting = New clsPluginSettings().SerializeToXML
        Dim oPlugin = NewPlugin()
        Dim Confirm As Boolean = False
        AddHandler oPlugin.PropertyGridSettings, Sub(sender, e)
                                                     DirectCast(sender, clsPluginSettings).NominalCOGSDefault = "5000"
                                                     ' On the first click e.Cancel is left as the plug-in
                                                     ' raised it, so that click must not save even though
                                                     ' the object was changed.
                                                     If Confirm Then e.Cancel = False
                                                 End Sub
        Dim oItem = oPlugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = "Settings")
        oItem.PerformClick()
        Assert.Equal(0, Updates)
        Confirm = True
        oItem.PerformClick()
        ' The second click confirms, giving exactly one Update, which carries the edited value.
        Assert.Equal(1, Updates)
        Assert.Equal("5000", clsPluginSettings.DeserializeFromXML(Setting).NominalCOGSDefault)
    End Sub

    ' Runs Job while a timer on this thread hands each form that opens to Answer; returns those forms' type names.
    Private Shared Function AnswerForms(Job As Action, Answer As Action(Of Form)) As List(Of String)
        Dim Seen As New List(Of String)
        ' A Windows Forms timer ticks through the message loop, which the modal dialogs inside Job
        ' keep running, so Answer acts while Job is blocked; a form that stays open across two
        ' ticks is seen twice.
        Using oTimer As New Timer With {.Interval = 200}
            AddHandler oTimer.Tick, Sub()
                                        ' ToList copies the collection because Answer may close
                                        ' forms, which changes OpenForms during the loop.
                                        For Each oForm In Application.OpenForms.Cast(Of Form).ToList
                                            Seen.Add(oForm.GetType.Name)
                                            Answer(oForm)
                                        Next
                                    End Sub
            oTimer.Start()
            Job()
        End Using
        Return Seen
    End Function

    Private Shared Function AllControls(Parent As Control) As IEnumerable(Of Control)
        ' Depth-first, each control comes before its own descendants.
        Return Parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Private Shared Function StockExport() As XElement
        ' All six selling prices are filled so the tests can see which columns the export drops.
        Return <Transaction><Stocks><Stock><StkCode>W1</StkCode><StkRRP>10</StkRRP><StkSelling1>8</StkSelling1><StkSelling2>7</StkSelling2>
                   <StkSelling3>6</StkSelling3><StkSelling4>5</StkSelling4><StkSelling5>4</StkSelling5><StkSelling6>3</StkSelling6></Stock></Stocks></Transaction>
    End Function

    <Fact>
    Public Sub Export_MapsPrices_AndSavesWhereTheDialogSays()
        Setting = New clsPluginSettings With {.ExportRRP = enumSelectedPrice.SellingPrice3, .ExportRRPMarkupAmount = 1, .ExportRRPAdjustmentRatio = 2,
                                              .ExportSelling1 = enumSelectedPrice.RecommendedRetailPrice}.SerializeToXML
        Dim Data = StockExport()
        Dim sFile As String = Path.Combine(TempDir, "EXP1.xml")
        AnswerForms(Sub() NewPlugin().ExportTransaction(Data, "EXP1"),
                    Sub(oForm)
                        ' The combo box showing the reference is taken to hold the file name, and
                        ' the full path in TempDir replaces it before Save is clicked.
                        AllControls(oForm).OfType(Of ComboBox).Single(Function(c) c.Text = "EXP1").Text = sFile
                        AllControls(oForm).OfType(Of Button).Single(Function(b) b.Text = "Save").PerformClick()
                    End Sub)
        ' StkRRP 14 is (StkSelling3 6 + 1) × 2 and StkSelling1 10 is the old StkRRP, while
        ' StkSelling2 to 6 are removed, both in the passed element and in the saved file.
        Dim Expected = <Stock><StkCode>W1</StkCode><StkRRP>14</StkRRP><StkSelling1>10</StkSelling1></Stock>.ToString
        Assert.Equal(Expected, Data.<Stocks>.<Stock>.Single.ToString)
        Assert.Equal(Expected, XElement.Load(sFile).<Stocks>.<Stock>.Single.ToString)
    End Sub

    <Fact>
    Public Sub Export_WithNoSettingsAndNoFileChosen_KeepsPrices_AndSaysSo()
        Setting = Nothing
        Dim Data = StockExport()
        ' Every form is closed unanswered; the second must be a message box, the prices stay 10
        ' and 8 without settings, and no file is written.
        Dim Seen = AnswerForms(Sub() NewPlugin().ExportTransaction(Data, "EXP2"), Sub(oForm) oForm.Close())
        Assert.Equal({"10", "8"}, {Data...<StkRRP>.Value, Data...<StkSelling1>.Value})
        Assert.Equal(2, Seen.Count)
        Assert.Contains("MessageBox", Seen(1))
        Assert.Empty(Directory.GetFiles(TempDir))
    End Sub
End Class
