' Enumerates price choices, and XmlSerializer writes each member as its own number text rather
' than its name.
Imports System.Xml.Serialization

Public Enum enumSelectedPrice
    <XmlEnum("0")> RecommendedRetailPrice = 0
    <XmlEnum("1")> SellingPrice1 = 1
    <XmlEnum("2")> SellingPrice2 = 2
    <XmlEnum("3")> SellingPrice3 = 3
    <XmlEnum("4")> SellingPrice4 = 4
    <XmlEnum("5")> SellingPrice5 = 5
    <XmlEnum("6")> SellingPrice6 = 6
    ''' <summary>
    ''' -1 lies outside the 0 to 6 price range and is written as "-1".
    ''' </summary>
    <XmlEnum("-1")> NotApplicable = -1
End Enum
