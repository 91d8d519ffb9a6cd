' Posts a batch of transaction headers and then, depending on two flags, queues purchase-order
' updates and reports the new splits back. The batch and flags come in through the Friend
' constructor, and createTransactions then walks each header in turn. It normalises the header's
' account reference and date, flags it to save posting numbers, skips non-positive net amounts and
' posts the rest. Split ids from posted headers go into one list, which is applied in a single
' call after the loop, before this whole object is passed on for marking orders posted.
Imports System.Reflection
Imports Act.Framework

<Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> <Serializable> Public Class TransactionCreator


    ''' <summary>
    ''' Left Nothing by the parameterless constructor, so it must be assigned before
    ''' createTransactions, which reads its Count first.
    ''' </summary>
    Public transactionsToCreate As List(Of HeaderData) = Nothing
    Public linkToPoc As Boolean = False
    Public updatePocWebapp As Boolean = False
    Public userEmailAddress As String = Nothing
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, so an instance built without arguments carries
    ''' session 0 until set.
    ''' </summary>
    Public sessionId As Integer = Nothing

    Friend Sub New(transactions As List(Of HeaderData), linkToPoc As Boolean,
                   updatePocWebapp As Boolean, userEmailAddress As String, sessionId As Integer)
        MyClass.transactionsToCreate = transactions
        MyClass.linkToPoc = linkToPoc
        MyClass.updatePocWebapp = updatePocWebapp
        MyClass.userEmailAddress = userEmailAddress
        MyClass.sessionId = sessionId
    End Sub

    Public Sub New()
        'necessary for creating on simulator
    End Sub

    Friend Sub createTransactions()

        Dim newSplitList As New List(Of NewSplit)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "starting to create " & transactionsToCreate.Count & " transactions", 27038, 0, 0)
        For Each transaction As HeaderData In transactionsToCreate

            ' Swaps the left curly double quote (U+201C) for a plain one; the right curly quote is
            ' left unchanged.
            transaction.ACCOUNT_REF = Replace(transaction.ACCOUNT_REF, ChrW(&H201C), """")

            ' For a Date, comparing with Nothing tests for the default value, so an unset date
            ' becomes today.
            If transaction.DATE = Nothing Then
                transaction.DATE = Today
            End If

            If linkToPoc Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Setting transaction to link to POC.", 27039, 0, 0)
                transaction.linkToPoc = True
                transaction.savePostingNumbers = True
            End If

            If updatePocWebapp Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Updating PocWebApp.", 27040, 0, 0)
                transaction.savePostingNumbers = True
            End If

            ' Continue For jumps past posting, queuing, split collection and the stop-event signal
            ' below, so a skipped header leaves no trace but the log.
            If transaction.getNetAmount() <= 0 Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Net amount of " & transaction.NET_AMOUNT & " is less than or equal to 0, skipping this header.", 27041, 0, 0)
                Continue For
            End If

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Creating transaction " & transaction.ToString(), 27042, 0, 0)
            transaction.createSingleTransactionPostOnceLoggedOn()

            ' Reads the header's own flag, so a header already flagged is queued even when the
            ' batch-level linkToPoc is False.
            If transaction.linkToPoc Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Updating PocTable", 27043, 0, 0)
                PurchaseOrderProcessing.QueueHeaderUpdate(transaction, sessionId)
            End If


            If updatePocWebapp Then

                For Each split As SplitData In transaction.splits
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "adding split record " & split.recordNumber & " to the list of splits that need to be used to update pocWebapp to reflect this new split.  It's split id is " & split.splitId, 27044, 0, 0)
                    Dim newSplit As New NewSplit()
                    newSplit.splitId = split.splitId
                    newSplit.recordNumber = CUInt(split.recordNumber)
                    newSplitList.Add(newSplit)
                Next

            End If

            ' Signalled once for each posted header, not once per batch.
            CacheUpdateWorker.JobContext._stopEvent.Set()

        Next

        If updatePocWebapp Then

            If newSplitList.Count > 0 Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "telling pocWebapp to remove splits", 27045, 0, 0)
                PurchaseOrderProcessing.ApplyExternalInvoices(newSplitList)
            End If

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "telling pocWebapp to mark orders posted", 27046, 0, 0)
            ' Runs whenever updatePocWebapp is set, even if no splits were collected.
            PurchaseOrderProcessing.ProcessPurchaseOrderTransactions(Me)

        End If

    End Sub


End Class
