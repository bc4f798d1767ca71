''' <summary>
''' Lists numeric codes for export destinations and export formats. The four Excel format names all
''' share the value 4, so a stored value cannot tell them apart.
''' </summary>
Public Enum crExpDestinationType
    crExpNoDestination = 0
    crExpDataFile = 1
    crExpMSExchange = 3
    crExpEmailMAPI = 2
    crImprDestination = 7
End Enum

Public Enum crExpFormatType
    crExpNoFormat = 0
    crExpCrystalReport = 1
    crExpExactRichText = 2
    crExpWordForWindows = 3
    crExpExcel50 = 4
    crExpExcel70 = 4
    crExpExcel80 = 4
    crExpExcel97 = 4
    crExpTabSeparatedText = 11
    crExpCharSeparatedValues = 10
    crExpText = 9
    crExpPortableDocFormat = 5
    crExpHTML40 = 7
    crExpHTML32Standard = 6
    crExpXML = 13
End Enum
