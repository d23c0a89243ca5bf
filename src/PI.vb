' Reshapes inter-company XML stock import files before they are imported, and rewrites stock price
' columns for export. PreProcessData checks the stream and sends .xml files to
' PreProcessStockData. That method reads the "General" plugin settings through the SettingsAction
' event and checks or records the file's identifier. It returns Transaction2, StockBC and Stocks
' elements keyed by those names. ExportTransaction reads the same settings, remaps price columns
' on each stock row and saves the XML through a save dialog. Settings are never cached:
' PreProcessStockData, ExportTransaction and EditSettings each re-read them via
' RaiseSettingAction, so a SettingsAction handler must be attached before any of them runs.
Imports System.IO
Imports System.Xml
Imports NORVORA
Imports NORVORA.StringExtensions
Imports IBSPI
Imports J2BasePI
Imports NORVORA.J2Dialogue
Imports NORVORA.DirectoryInfoExtensions
Imports NORVORA.J2EventArg
Public Class PI
    Implements IInterCompanyDataExchangePreProcessor, iJ2BasePI, iJ2BaseSettingsPI

    Public Event GetExchangeRate As ReturnObjectEventHandler

    ''' <summary>
    ''' Set to PreProcessData and never reassigned in this class; PreProcessorType returns it
    ''' unchanged.
    ''' </summary>
    Private _PreProcessorType As enumPreProcessorType = enumPreProcessorType.PreProcessData

    Public ReadOnly Property FileDialogFilter As String Implements IInterCompanyDataExchangePreProcessor.FileDialogFilter
        Get
            ' Only the .xml choice is processed; a .txt file chosen here reaches the
            ' NotImplementedException branch of PreProcessData.
            Return "Stock Import File (*.xml)|*.xml|Flat File (*.txt)|*.txt"
        End Get
    End Property

    Public ReadOnly Property FileLocation As enumFileLocation Implements IInterCompanyDataExchangePreProcessor.FileLocation
        Get
            Return enumFileLocation.Data
        End Get
    End Property

    Public ReadOnly Property PreProcessorType As enumPreProcessorType Implements IIBSPI.PreProcessorType
        Get
            Return _PreProcessorType
        End Get
    End Property

    ''' <summary>
    ''' oDataStream must be non-Nothing and must wrap a file stream. The file's extension, not its
    ''' content, decides the route, so stock.XML is accepted because the comparison ignores case.
    ''' </summary>
    Public Function PreProcessData(oDataStream As StreamReader, oDataStream2 As StreamReader, SupplierCode As String) As Dictionary(Of String, XElement) Implements IIBSPI.PreProcessData
        If oDataStream Is Nothing Then Throw New J2Errors.myAppException("No DataStream!")
        Dim pppData As Dictionary(Of String, XElement)
        If oDataStream IsNot Nothing Then
            ' Upper-cased short type names are compared, so only a BaseStream whose runtime type
            ' is named FileStream passes. A memory or network stream, or a FileStream subclass
            ' with a different name, throws NotImplementedException.
            Select Case oDataStream.BaseStream.GetType().Name.ToUpperInvariant()
                Case GetType(FileStream).Name.ToUpperInvariant()
                    ' FileInfo.Extension includes the leading dot, which is why the comparison is
                    ' against ".xml" rather than "xml".
                    Dim oFile As New FileInfo(DirectCast(oDataStream.BaseStream, FileStream).Name)
                    If oFile.Extension.Equals(".xml", StringComparison.InvariantCultureIgnoreCase) Then
                        pppData = PreProcessStockData(oDataStream, SupplierCode)
                    Else
                        Throw New NotImplementedException("Files of extension type '{0}' are not implemented!".FormatWith(oFile.Extension))
                    End If
                Case Else
                    Throw New NotImplementedException("Data Streams of type '{0}' are not implemented!".FormatWith(oDataStream.BaseStream.GetType.FullName))
            End Select
        Else
            Throw New J2Errors.myAppException("No import file!")
        End If
        Return pppData
    End Function

    ''' <summary>
    ''' Each non-empty child of the loaded root describes one image. Each child must carry a
    ''' FilePath attribute naming an existing file; the first failure throws and nothing is
    ''' returned. Passing children get IPType and IPOrigFileName appended. The result pairs the
    ''' modified document under ItemPhotos with an empty StockBC element.
    ''' </summary>
    Private Function PreProcessPhotoData(oDataStream As StreamReader, SupplierCode As String, RootDir As DirectoryInfo) As Dictionary(Of String, XElement)
        Dim retVal As New Dictionary(Of String, XElement)
        Dim XDoc As XElement = XElement.Load(oDataStream)
        ' IsEmpty is true for a child with no content, such as a self-closing element, even if it
        ' has attributes, so such children are skipped without a FilePath check.
        For Each ImageData As XElement In XDoc.Elements.Where(Function(f) Not f.IsEmpty)
            ' The default field list is applied only when absent, so a list supplied in the file
            ' takes precedence.
            If ImageData.Attribute("InsertOnlyFieldList") Is Nothing Then
                ImageData.SetAttributeValue("InsertOnlyFieldList", "IPRefCode, IPType, IPOrigFileName, IPPhoto, IPPhotoThumbnail, IPRefUID")
            End If
            Dim xaFilepath As XAttribute = ImageData.Attributes.Where(Function(o) o.Name.LocalName.Equals("FilePath")).SingleOrDefault
            If xaFilepath IsNot Nothing Then
                Dim imageFilepath As String = xaFilepath.Value
                ' Only paths starting with ".\" are resolved against RootDir through CombineFile.
                ' Any other path is passed to File.Exists as written, which resolves relative
                ' paths against the process's current directory.
                If imageFilepath.StartsWith(".\") Then
                    imageFilepath = RootDir.CombineFile(imageFilepath).FullName
                End If
                If File.Exists(imageFilepath) Then
                    ImageData.Add(<IPType>S</IPType>)
                    ' The file name is taken from the attribute's original value rather than the
                    ' resolved path; both end in the same file name.
                    ImageData.Add(<IPOrigFileName><%= xaFilepath.Value.ToFileInfo.Name %></IPOrigFileName>)
                Else
                    Throw New Exception("Image file '{0}' not found!".FormatWith(imageFilepath))
                End If
            Else
                Throw New Exception("Attribute 'FilePath' not found!")
            End If
        Next
        retVal.Add("ItemPhotos", XDoc)
        retVal.Add("StockBC", <StockBC></StockBC>)
        Return retVal
    End Function

    ''' <summary>
    ''' Settings must exist or this throws before the file is read. The root's first attribute is
    ''' the file identifier, and Transaction and StockBC children are required. Stock rows have
    ''' their two imported prices adjusted by markup and ratio and written to the configured target
    ''' columns. Tax and nominal defaults are then filled in.
    ''' </summary>
    Private Function PreProcessStockData(oDataStream As StreamReader, SupplierCode As String) As Dictionary(Of String, XElement)
        Dim moPluginSetting As clsPluginSettings = Nothing
        ' RaiseSettingAction throws if no handler is attached; a handler that leaves SettingValue
        ' as Nothing leads to the exception below.
        Dim sParams As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.Read, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(sParams)
        If sParams.SettingValue IsNot Nothing Then
            moPluginSetting = clsPluginSettings.DeserializeFromXML(sParams.SettingValue)
        Else
            Throw New Exception("Could not get Settings for this Plugin!")
        End If

        ' The XmlTextReader reads the raw BaseStream, so the encoding comes from the XML itself
        ' rather than from the StreamReader. With XmlResolver set to Nothing, external references
        ' in the document are not fetched.
        Dim xDoc As XElement = XElement.Load(New XmlTextReader(oDataStream.BaseStream) With {.XmlResolver = Nothing})
        Dim retVal As New Dictionary(Of String, XElement)(3)
        Dim FileIdentifier As String = ""
        ' The first attribute is used whatever its name; a root without attributes yields an empty
        ' identifier.
        If xDoc.FirstAttribute IsNot Nothing Then FileIdentifier = xDoc.FirstAttribute.Value
        Dim ImportFileIdentifier As XElement = <Identifier><%= FileIdentifier %></Identifier>
        ' The first import stores the file's identifier and persists it with an Update action;
        ' later files must carry an equal value. For example, with an empty stored value a file
        ' marked X1 stores X1, and a later file marked X2 then throws.
        If moPluginSetting.ImportSourceIdentifier = "" Then
            moPluginSetting.ImportSourceIdentifier = FileIdentifier
            sParams.SettingValue = moPluginSetting.SerializeToXML
            sParams.SettingAction = PluginSettingsEventArgs.enumSettingAction.Update
            RaiseSettingAction(sParams)
        ElseIf FileIdentifier <> moPluginSetting.ImportSourceIdentifier Then
            Throw New J2Errors.myAppException("File Identifier '" & FileIdentifier & "' does not match!" & vbCrLf & "Please ensure file originates from the correct supplier.")
        End If
        ' Collects every child of Transaction in document order, after the header and line edits
        ' below.
        Dim pppData As XElement = <Transaction2></Transaction2>
        ' The file must contain a Transaction element and a StockBC element. Without them,
        ' Elements is called on Nothing.
        For Each TDoc As XElement In xDoc.Element("Transaction").Elements
            Select Case TDoc.Name.LocalName.ToUpperInvariant
                ' Both sides are upper-cased, so the element names are matched regardless of case.
                Case "TransactionLines".ToUpperInvariant
                    For Each TL As XElement In TDoc.Elements
                        ' The supplier's own code is kept in OrigBRILADEXRefCode. Single throws when a
                        ' line has no Code or more than one.
                        TL.SetAttributeValue("OrigBRILADEXRefCode", TL.<Code>.Single.Value)
                        ' Element returns only the first match, so only one Location child per
                        ' line is removed.
                        If TL.Element("Location") IsNot Nothing Then TL.Element("Location").Remove()
                    Next
                Case "TransactionHeader".ToUpperInvariant
                    ' When THBackLink or THCSCode is missing, DefaultIfEmpty supplies a detached
                    ' element, so the assignment leaves TDoc unchanged. Single throws if the
                    ' header has two of the same element.
                    TDoc.<THBackLink>.DefaultIfEmpty(<THBackLink></THBackLink>).Single().Value = ""
                    TDoc.<THCSCode>.DefaultIfEmpty(<THCSCode></THCSCode>).Single().Value = SupplierCode
            End Select
            ' LINQ to XML copies an element that already has a parent when it is added, so pppData
            ' receives copies and xDoc keeps its originals.
            pppData.Add(TDoc)
        Next
        Dim pppBC As XElement = <StockBC></StockBC>
        ' Only Row children of StockBC are carried over; any other child is dropped.
        For Each BRow As XElement In xDoc.Element("StockBC").Elements("Row")
            pppBC.Add(BRow)
        Next
        Dim ImportGroups As Boolean = False
        Dim ImportRRPTo As String = "StkRRP"
        Dim ImportSelling1To As String = "StkSelling1"
        Dim ImportRRPSurcharge As Double = 0
        Dim ImportRRPRate As Double = 0
        Dim ImportSelling1Surcharge As Double = 0
        Dim ImportSelling1Rate As Double = 0
        Dim XElmStkRRP As Double = 0
        Dim XElmStkSelling1 As Double = 0
        If moPluginSetting IsNot Nothing Then
            With moPluginSetting
                ' RecommendedRetailPrice keeps the StkRRP default; NotApplicable suppresses
                ' writing the imported RRP at all.
                Select Case .ImportRRP
                    Case enumSelectedPrice.NotApplicable
                        ImportRRPTo = "N/A"
                    Case enumSelectedPrice.RecommendedRetailPrice
                    Case Else
                        ' The enum's integer value picks the selling-price column, e.g. a value of
                        ' 3 maps to StkSelling3. RecommendedRetailPrice keeps the StkRRP default.
                        ImportRRPTo = String.Format("StkSelling{0}", CInt(moPluginSetting.ImportRRP))
                End Select
                Select Case .ImportSelling1
                    Case enumSelectedPrice.NotApplicable
                        ImportSelling1To = "N/A"
                    Case enumSelectedPrice.RecommendedRetailPrice
                        ' RecommendedRetailPrice maps to StkRRP, and SellingPrice1 keeps the
                        ' StkSelling1 default.
                        ImportSelling1To = "StkRRP"
                    Case enumSelectedPrice.SellingPrice1
                    Case Else
                        ImportSelling1To = String.Format("StkSelling{0}", CInt(moPluginSetting.ImportSelling1))
                End Select
                ' Markup amounts are added first and ratios applied afterwards in the row loop
                ' below; the settings object is the only source of these values.
                ImportRRPSurcharge = .ImportRRPMarkupAmount
                ImportRRPRate = .ImportRRPAdjustmentRatio
                ImportSelling1Surcharge = .ImportSelling1MarkupAmount
                ImportSelling1Rate = .ImportSelling1AdjustmentRatio
                ImportGroups = .ImportGroupsAndCategories
            End With
        End If
        Dim pppStock As XElement = <Stocks></Stocks>
        ' A missing Stocks element or one without rows yields a single placeholder Row. That row
        ' still passes through the loop and receives the nominal defaults, so the Stocks output
        ' always has at least one Row. Two Stocks elements make Single throw.
        For Each pppSRow As XElement In xDoc.<Stocks>.DefaultIfEmpty(<Stocks></Stocks>).Single.<Row>.DefaultIfEmpty(<Row></Row>)
            ' -999999 marks a missing price. Like zero or any negative value, it fails the later
            ' greater-than-zero checks and so is never written. CDbl parses with the current
            ' culture.
            XElmStkRRP = CDbl(pppSRow.<StkRRP>.DefaultIfEmpty(<StkRRP>-999999</StkRRP>).Value)
            XElmStkSelling1 = CDbl(pppSRow.<StkSelling1>.DefaultIfEmpty(<StkSelling1>-999999</StkSelling1>).Value)
            ' The source price elements are removed so that only the adjusted values, under their
            ' target names, remain on the row.
            pppSRow.<StkRRP>.Remove()
            pppSRow.<StkSelling1>.Remove()
            ' The surcharge is added before the ratio multiplies. For example, an RRP of 10 with
            ' surcharge 2 and ratio 1.5 becomes (10 + 2) × 1.5 = 18, rounded through NumRound(3).
            ' A ratio of exactly 1 skips the multiplication.
            If XElmStkRRP > 0 AndAlso ImportRRPSurcharge <> 0 Then XElmStkRRP += ImportRRPSurcharge
            If XElmStkRRP > 0 AndAlso ImportRRPRate <> 1 Then XElmStkRRP = (XElmStkRRP * ImportRRPRate).NumRound(3)
            If XElmStkSelling1 > 0 AndAlso ImportSelling1Surcharge <> 0 Then XElmStkSelling1 += ImportSelling1Surcharge
            If XElmStkSelling1 > 0 AndAlso ImportSelling1Rate <> 1 Then XElmStkSelling1 = (XElmStkSelling1 * ImportSelling1Rate).NumRound(3)
            ' A positive adjusted price is written under the mapped column name, for example
            ' StkSelling3 when ImportRRP has the value 3.
            If Not ImportRRPTo.Equals("N/A", StringComparison.InvariantCultureIgnoreCase) AndAlso XElmStkRRP > 0 Then
                pppSRow.Add(New XElement(ImportRRPTo, XElmStkRRP))
            End If
            If Not ImportSelling1To.Equals("N/A", StringComparison.InvariantCultureIgnoreCase) AndAlso XElmStkSelling1 > 0 Then
                pppSRow.Add(New XElement(ImportSelling1To, XElmStkSelling1))
            End If
            ' Group and category are kept only when the ImportGroupsAndCategories setting is on;
            ' colour and location below are always dropped.
            If Not ImportGroups Then
                pppSRow.<StkGroup>.Remove()
                pppSRow.<StkCateg>.Remove()
            End If
            pppSRow.<StkColour>.Remove()
            pppSRow.<StkLocation>.Remove()
            ' "--" marks a missing tax code. The sales code is copied into StkPurchTaxCode only
            ' when the row has a sales code and no purchase code. For example, StkTaxCode T1 with
            ' no StkPurchTaxCode gains StkPurchTaxCode T1.
            Dim VATCode As String = pppSRow.<StkTaxCode>.DefaultIfEmpty(<StkTaxCode>--</StkTaxCode>).Value
            Dim PurVATCode As String = pppSRow.<StkPurchTaxCode>.DefaultIfEmpty(<StkPurchTaxCode>--</StkPurchTaxCode>).Value
            If Not VATCode.Equals("--") AndAlso PurVATCode.Equals("--") Then
                pppSRow.Add(<StkPurchTaxCode><%= VATCode %></StkPurchTaxCode>)
            End If
            ' The four nominal codes are appended to every row from the settings, regardless of
            ' what the file held.
            pppSRow.Add(<StkNomCOGS><%= moPluginSetting.NominalCOGSDefault %></StkNomCOGS>)
            pppSRow.Add(<StkNomIncome><%= moPluginSetting.NominalIncomeDefault %></StkNomIncome>)
            pppSRow.Add(<StkNomAsset><%= moPluginSetting.NominalAssetDefault %></StkNomAsset>)
            pppSRow.Add(<StkNomWIP><%= moPluginSetting.NominalWIPDefault %></StkNomWIP>)
            pppStock.Add(pppSRow)
        Next

        ' The keys name the three sections; PreProcessData passes this dictionary back unchanged.
        retVal.Add("Transaction2", pppData)
        retVal.Add("StockBC", pppBC)
        retVal.Add("Stocks", pppStock)
        Return retVal
    End Function

    Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized
    End Sub

#Region "iJ2BasePI"

    Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
        Get
            Return 50
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements iJ2BasePI.Enabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AboutAuthor As String Implements iJ2BasePI.AboutAuthor
        Get
            Return "NORVORA Limited"
        End Get
    End Property

    Public ReadOnly Property AboutCopyright As String Implements iJ2BasePI.AboutCopyright
        Get
            Return "© NORVORA Limited"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements iJ2BasePI.AboutDescription
        Get
            Return "NORVORA Invoice Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements iJ2BasePI.AboutFullName
        Get
            Return "NORVORA Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements iJ2BasePI.AboutDate
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements iJ2BasePI.AboutVersion
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements iJ2BasePI.DLLFile
        Get
            Return New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property

    Private _ContextMenuStrip As ContextMenuStrip = Nothing
    ''' <summary>
    ''' The menu is built on first access and reused afterwards; its single Settings item calls
    ''' EditSettings.
    ''' </summary>
    Public ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements iJ2BasePI.ContextMenuStrip
        Get
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New ContextMenuStrip
                _ContextMenuStrip.Items.Add("Settings", Nothing, AddressOf EditSettings)
            End If
            Return _ContextMenuStrip
        End Get
    End Property
    Public ReadOnly Property ToolTipText As String Implements iJ2BasePI.ToolTipText
        Get
            Return "NORVORA Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property UID As Guid Implements iJ2BasePI.UID
        Get
            Return New Guid("650992F7-3FBB-436E-B66E-3A66F40EFC03")
        End Get
    End Property
    Public ReadOnly Property Logo As System.Drawing.Image Implements iJ2BasePI.Logo
        Get
            Return My.Resources.BRILADEX
        End Get
    End Property

#End Region

    Public ReadOnly Property Name As String Implements iJ2BasePI.Name
        Get
            Return "NORVORA Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    ''' <summary>
    ''' Missing settings leave pass-through defaults, so prices are exported unchanged. Each stock
    ''' row's price columns are rebuilt before the save dialog is shown. Any exception is logged and
    ''' reported, and the export XML is copied to the clipboard.
    ''' </summary>
    Public Sub ExportTransaction(xmlExportData As XElement, strReference As String) Implements IIBSPI.ExportTransaction
        Try
            Dim moPluginSetting As clsPluginSettings = Nothing
            Dim sParams As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.Read, .Plugin = Me, .SettingName = "General"}
            RaiseSettingAction(sParams)
            If sParams.SettingValue IsNot Nothing Then
                moPluginSetting = clsPluginSettings.DeserializeFromXML(sParams.SettingValue)
            End If

            Dim ExportRRPFrom As String = "StkRRP"
            Dim ExportSelling1From As String = "StkSelling1"
            Dim ExportRRPSurcharge As Double = 0
            ' A ratio of 1 and a surcharge of 0 leave prices untouched when no settings are
            ' stored.
            Dim ExportRRPRate As Double = 1
            Dim ExportSelling1Surcharge As Double = 0
            Dim ExportSelling1Rate As Double = 1
            If moPluginSetting IsNot Nothing Then
                With moPluginSetting
                    ' Here the setting names the source column. For example, an ExportRRP value of
                    ' 2 reads StkSelling2 and writes it out as StkRRP.
                    Select Case .ExportRRP
                        Case enumSelectedPrice.NotApplicable
                            ExportRRPFrom = "N/A"
                        Case enumSelectedPrice.RecommendedRetailPrice
                        Case Else
                            ExportRRPFrom = "StkSelling" & CInt(.ExportRRP)
                    End Select
                    Select Case .ExportSelling1
                        Case enumSelectedPrice.NotApplicable
                            ExportSelling1From = "N/A"
                        Case enumSelectedPrice.RecommendedRetailPrice
                            ExportSelling1From = "StkRRP"
                        Case enumSelectedPrice.SellingPrice1
                        Case Else
                            ExportSelling1From = "StkSelling" & CInt(.ExportSelling1)
                    End Select
                    ExportRRPSurcharge = .ExportRRPMarkupAmount
                    ExportRRPRate = .ExportRRPAdjustmentRatio
                    ExportSelling1Surcharge = .ExportSelling1MarkupAmount
                    ExportSelling1Rate = .ExportSelling1AdjustmentRatio
                End With
            End If

            Dim rrp As Double = 0
            Dim selling1 As Double = 0
            Dim XElmStocks As XElement = xmlExportData.Element("Stocks")
            If Not XElmStocks Is Nothing Then
                ' Each row must carry StkRRP and StkSelling1 through StkSelling6. If one is
                ' missing, Element returns Nothing, Remove fails and the export drops into the
                ' Catch block.
                For Each XElmStock As XElement In XElmStocks.Elements
                    ' Source values are read before the selling columns are removed below, because
                    ' a mapping can point at any of them.
                    If Not ExportRRPFrom.Equals("N/A", StringComparison.InvariantCultureIgnoreCase) Then rrp = CDbl(XElmStock.Element(ExportRRPFrom).Value)
                    If Not ExportSelling1From.Equals("N/A", StringComparison.InvariantCultureIgnoreCase) Then selling1 = CDbl(XElmStock.Element(ExportSelling1From).Value)
                    XElmStock.Element("StkRRP").Remove()
                    For s As Integer = 1 To 6
                        XElmStock.Element("StkSelling" & s.ToString).Remove()
                    Next
                    ' Unlike import, adjustments apply whatever the price's sign. For example, a
                    ' price of 0 with surcharge 2 and ratio 1 exports as 2.
                    If ExportRRPSurcharge <> 0 Then rrp += ExportRRPSurcharge
                    If ExportRRPRate <> 1 Then rrp = (rrp * ExportRRPRate).NumRound(3)
                    If ExportSelling1Surcharge <> 0 Then selling1 += ExportSelling1Surcharge
                    If ExportSelling1Rate <> 1 Then selling1 = (selling1 * ExportSelling1Rate).NumRound(3)
                    ' Only StkRRP and StkSelling1 are written back; StkSelling2 to StkSelling6 are
                    ' left out of the exported rows.
                    If Not ExportRRPFrom.Equals("N/A", StringComparison.InvariantCultureIgnoreCase) Then XElmStock.Add(New XElement("StkRRP", rrp))
                    If Not ExportSelling1From.Equals("N/A", StringComparison.InvariantCultureIgnoreCase) Then XElmStock.Add(New XElement("StkSelling1", selling1))
                Next
            End If

            Dim dlgSFI As New SaveFileDialog
            dlgSFI.Filter = "XML Document|*.xml"
            dlgSFI.Title = "Export BRILADEX Data To File"
            ' The reference becomes the suggested file name. Cancelling or clearing the name shows
            ' a message and saves nothing.
            dlgSFI.FileName = strReference
            If dlgSFI.ShowDialog() = DialogResult.OK AndAlso dlgSFI.FileName <> "" Then
                ' OpenFile opens the chosen path for writing, creating or overwriting the file.
                Dim oFileStream = dlgSFI.OpenFile
                xmlExportData.Save(oFileStream)
                oFileStream.Close()
            Else
                MsgBox("No File Chosen")
            End If
        Catch ex As Exception
            J2Logs.modLog.LogError(ex, Nothing, 0)
            ErrorMsg(String.Format("Plugin {0} captured an exception while" & vbCrLf & "Executing the Export Transactions To BRILADEX!", Name), "", Nothing, DialogueIcon.Error)
            ' Copying the XML to the clipboard keeps the prepared export data available after a
            ' failure.
            My.Computer.Clipboard.SetText(xmlExportData.ToString)
            ' In debug mode the exception text is shown and Stop breaks into an attached debugger.
            If Utility.DebugMode Then
                ErrorMsg(ex.Message, "", Nothing, DialogueIcon.Error)
                Stop
            End If
        End Try
    End Sub

#Region "iJ2BaseSettingsPI"

#Region "Events"

    Public Event PropertyGridSettings As System.ComponentModel.CancelEventHandler Implements iJ2BasePI.PropertyGridSettings
    Public Event SettingsAction As PluginSettingsEventHandler Implements iJ2BasePI.SettingsAction

#End Region

#Region "Properties"
    ''' <summary>
    ''' Assigning Nothing to an enum gives its zero value.
    ''' </summary>
    Public Property enuSettingsType As J2BasePI.App_Library.enumPluginSettingsType = Nothing Implements iJ2BasePI.enuSettingsType
    Public Property GetSuffixName As String = "" Implements iJ2BasePI.GetSuffixName

#End Region

#Region "Internal Code"

    ''' <summary>
    ''' SettingsActionEvent is the delegate field Visual Basic generates for the SettingsAction
    ''' event. Checking it turns a missing handler into an exception instead of leaving SettingValue
    ''' unset. Handlers receive the same argument object, so values they set are visible to the
    ''' caller afterwards.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Nothing happens if no stored setting is returned. Otherwise the deserialized settings object
    ''' is the event's sender, so a handler edits it in place.
    ''' </summary>
    Public Sub EditSettings()
        Dim moPluginSetting As clsPluginSettings = Nothing
        Dim sParams As New PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.Read, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(sParams)
        If sParams.SettingValue IsNot Nothing Then
            moPluginSetting = clsPluginSettings.DeserializeFromXML(sParams.SettingValue)
            Dim eParams As New System.ComponentModel.CancelEventArgs
            ' Cancel starts as True, so the edit is saved only if a PropertyGridSettings handler
            ' clears it; with no handler attached, nothing is written back.
            eParams.Cancel = True
            RaiseEvent PropertyGridSettings(moPluginSetting, eParams)
            If Not eParams.Cancel Then
                sParams.SettingValue = moPluginSetting.SerializeToXML
                sParams.SettingAction = PluginSettingsEventArgs.enumSettingAction.Update
                RaiseSettingAction(sParams)
            End If
        End If
    End Sub

#End Region

#End Region

End Class
