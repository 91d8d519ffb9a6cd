<System.Serializable> Public Enum ExcelDocumentFileType
    XLS 'excel
    XLSX 'new excel
    XLSB 'compressed excel
    XLSM 'macro enabled excel
    CSV
    UNKNOWN 'invalid file
End Enum
