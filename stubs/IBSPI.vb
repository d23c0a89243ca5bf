' Stand-in for the host program's IBSPI assembly: the contracts of an inter-company data exchange
' pre-processor, as the plug-in implements them.
Namespace IBSPI

    Public Enum enumPreProcessorType
        PreProcessData
    End Enum

    Public Enum enumFileLocation
        Data
    End Enum

    Public Interface IIBSPI
        ReadOnly Property PreProcessorType As enumPreProcessorType
        Function PreProcessData(oDataStream As StreamReader, oDataStream2 As StreamReader, SupplierCode As String) As Dictionary(Of String, XElement)
        Sub ExportTransaction(xmlExportData As XElement, strReference As String)
    End Interface

    Public Interface IInterCompanyDataExchangePreProcessor
        Inherits IIBSPI
        ReadOnly Property FileDialogFilter As String
        ReadOnly Property FileLocation As enumFileLocation
    End Interface

End Namespace
