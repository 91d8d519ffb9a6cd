' Reads service line text from a shared text file and answers questions about line items: whether
' a document type's line list is loaded, whether a line counts as service, and whether its stock
' code falls in a given category. The text lookup picks a settings key (company-specific when a
' current company id is set), builds the file path, then opens the file for shared reading and
' retries while another process holds it.
Imports System.IO
Imports AdvantageCommonCode

Partial Module LineItemFunctions
    Partial Class LineItem
        Inherits SageDataObject

        Friend Shared Function getServiceItemText(serviceTextFileOffset As Integer) As String
            Dim serviceTextFilePath As String
            Try
                ' An id of -1 means no current company, so the general key is used instead of one
                ' with a company suffix.
                If Globals.CurrentCompany.GetId() = -1 Then
                    serviceTextFilePath = Settings.getValue(StringTable.GetString(-54327060))
                Else
                    serviceTextFilePath = Settings.getValue(StringTable.GetString(-54343222) &
                                                            CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
                End If
            Catch ex As FatalException
                ' If resolving the company fails with a FatalException, the general key is used as
                ' a fallback.
                serviceTextFilePath = Settings.getValue(StringTable.GetString(-54327060))
            End Try
            ' Makes sure the folder setting ends with this string before the file name is
            ' appended.
            If Microsoft.VisualBasic.Right(serviceTextFilePath, 1) <> StringTable.GetString(-54300513) Then serviceTextFilePath &= StringTable.GetString(-54300513)

            ' First read the file pointer from the POSITION field.
            ' Use this to position in the separate service text file and read the text.
            ' If the file is already open, retry every 200mS, up to 40 times, in case some other process is using it.
            Dim textFileFullPath As String = serviceTextFilePath & StringTable.GetString(-54413622)
            Dim tries As Integer = 0 ' Quite common for one file to be in use by more than one process.
            Dim getTextSuccess As Boolean = False
            Dim lastExceptionMessage As String = Nothing
            Do
                Try
                    ' FileShare.ReadWrite lets the read succeed while other processes still have
                    ' the file open for writing.
                    Dim serviceTextFile As New FileStream(textFileFullPath, FileMode.Open, FileAccess.Read,
                    FileShare.ReadWrite)
                    Using serviceTextFile
                        ' Each entry holds a two-byte length at the offset and its text from
                        ' offset + 4; with offset 100 and length 6, five bytes are read from 104,
                        ' dropping the final null.
                        Dim textLength As UInt16 = Sage50FileLayout.ReadUInt16(RecordFile.ReadBytes(serviceTextFile, serviceTextFileOffset, 2), 0)
                        ' Do not use the last character as it is a null terminator.
                        getServiceItemText = SystemHelpers.DecodeWindows1252(RecordFile.ReadBytes(serviceTextFile, serviceTextFileOffset + 4, textLength - 1))
                    End Using
                    getTextSuccess = True
                    Exit Do
                Catch ex As Exception
                    lastExceptionMessage = StringTable.GetString(-54414020) & ex.Message
                End Try
                Threading.Thread.Sleep(200)
                tries += 1
                ' After 40 failed tries (about 8 seconds of sleeping), the loop gives up, only the
                ' last error is logged, and the function returns Nothing.
                If tries >= 40 Then Exit Do
            Loop
            If Not getTextSuccess Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error],
                                                  lastExceptionMessage, 48007, 0, 0)
        End Function
        Friend Shared Function isLineItemListLoaded(documentType As LedgerDocumentFunctions.SageDocumentType) As Boolean
            Select Case documentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE
                    Return invoiceLineItemsLoaded
                Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
                    Return salesOrderLineItemsLoaded
                Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
                    Return purchaseOrderLineItemsLoaded
                Case Else
                    ' Any document type other than invoice, sales order or purchase order reports
                    ' its list as not loaded.
                    Return False
            End Select
        End Function
        Friend Function isServiceDocumentOrServiceProduct() As Boolean
            If lineProduct.isServiceProduct Then Return True
            ' With no parent document, only the product's own service flag can make this True.
            Return parentDocument IsNot Nothing _
                   AndAlso parentDocument.isServiceLedgerDocument
        End Function

        Friend Function isOfStockCategory(stockCategoryIdToMatch As Short) As Boolean
            Dim retrievedStockCategoryId As Short =
                    ProductFunctions.StockCategory.getStockCategoryId(STOCK_CODE)
            ' A category id of zero or less never matches, even when the requested id is also zero
            ' or less.
            Return retrievedStockCategoryId > 0 _
                   AndAlso retrievedStockCategoryId = stockCategoryIdToMatch
        End Function
    End Class
End Module
