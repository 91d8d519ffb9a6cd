Imports ZenneRo.Statics
Imports ZenneRo.LedgerDocumentFunctions
Imports System.Reflection

Partial Module LineItemFunctions
End Module
