Imports System.Xml.Serialization

''' <summary>
''' The plug-in's own settings, kept by the host as the XML of the "General" setting.
''' </summary>
Public Class clsPluginSettings
    Public Property ImportSourceIdentifier As String = ""
    ''' <summary>
    ''' On import the chosen price names the column an incoming StkRRP goes to, as (price + markup)
    ''' × ratio; the tests map RRP 10 with SellingPrice2, markup 2 and ratio 1.1 to StkSelling2
    ''' 13.2, while markup 0 and ratio 1 leave a price unchanged.
    ''' </summary>
    Public Property ImportRRP As enumSelectedPrice = enumSelectedPrice.RecommendedRetailPrice
    Public Property ImportRRPMarkupAmount As Double
    Public Property ImportRRPAdjustmentRatio As Double = 1
    Public Property ImportSelling1 As enumSelectedPrice = enumSelectedPrice.SellingPrice1
    Public Property ImportSelling1MarkupAmount As Double
    Public Property ImportSelling1AdjustmentRatio As Double = 1
    Public Property ImportGroupsAndCategories As Boolean
    ''' <summary>
    ''' On export the chosen price names the column read into StkRRP; the tests turn StkSelling3 6
    ''' with markup 1 and ratio 2 into StkRRP 14.
    ''' </summary>
    Public Property ExportRRP As enumSelectedPrice = enumSelectedPrice.RecommendedRetailPrice
    Public Property ExportRRPMarkupAmount As Double
    Public Property ExportRRPAdjustmentRatio As Double = 1
    Public Property ExportSelling1 As enumSelectedPrice = enumSelectedPrice.SellingPrice1
    Public Property ExportSelling1MarkupAmount As Double
    Public Property ExportSelling1AdjustmentRatio As Double = 1
    Public Property NominalCOGSDefault As String = ""
    Public Property NominalIncomeDefault As String = ""
    Public Property NominalAssetDefault As String = ""
    Public Property NominalWIPDefault As String = ""

    ''' <summary>
    ''' Elements missing from the XML keep the initializer defaults above, since XmlSerializer
    ''' builds the object with the parameterless constructor and sets only what it finds.
    ''' </summary>
    Public Shared Function DeserializeFromXML(XML As String) As clsPluginSettings
        Using oReader As New StringReader(XML)
            Return DirectCast(New XmlSerializer(GetType(clsPluginSettings)).Deserialize(oReader), clsPluginSettings)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using oWriter As New StringWriter
            Dim oSerializer As New XmlSerializer(GetType(clsPluginSettings))
            oSerializer.Serialize(oWriter, Me)
            Return oWriter.ToString
        End Using
    End Function
End Class
