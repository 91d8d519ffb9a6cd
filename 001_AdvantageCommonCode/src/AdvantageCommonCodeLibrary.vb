''' <summary>
''' Provides access to various useful classes and forms in the Advantage Common Code library.
''' </summary>
Public Class AdvantageCommonCodeLibrary
    ''' <summary>
    ''' Kept private so the library cannot be created without going through the password check.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Instantiates a new instance of the Advantage Common Code library using the
    ''' password provided.
    ''' </summary>
    ''' <param name="password">The password to use when unlocking Advantage Common Code.</param>
    ''' <exception cref="System.ArgumentException">Thrown if the password is not correct.</exception>
    Public Sub New(ByVal password As String)
        ' Activation state is held in ActivationModule rather than in this instance. isValid
        ' reports that shared state.
        If (Not ActivationModule.TryActivate(password)) Then
            ' The exception carries no message. A wrong password is known only by its type.
            Throw New ArgumentException
        End If
    End Sub

    ''' <summary>
    ''' Check whether this instance of Advantage Common Code is active.
    ''' </summary>
    ''' <returns>TRUE if the password used to instantiate this instance was correct, FALSE otherwise.</returns>
    Public Function isValid() As Boolean
        Return ActivationModule.IsActivated()
    End Function

    ''' <summary>
    ''' Displays a form showing the user static information about the current program.
    ''' </summary>
    ''' <param name="productShortName">The short name of the program.</param>
    ''' <param name="callingProductVersion">The version of the calling product.</param>
    ''' <param name="websiteProductRoot">The root URL of the website that contains additional information
    ''' about the product.</param>
    ''' <param name="supportEmailAddress">The email address to which support enquiries should be sent.</param>
    ''' <returns>TRUE if Advantage Common Code could be used and the form shown, FALSE otherwise.</returns>
    Public Function showAboutForm(ByVal productShortName As String, ByVal callingProductVersion As String, ByVal websiteProductRoot As String, ByVal supportEmailAddress As String, ByVal showLicenceInformation As Boolean) As Boolean
        Return AboutModule.ShowAboutDialog(productShortName, callingProductVersion, websiteProductRoot, supportEmailAddress, Me, showLicenceInformation, False)
    End Function

    ''' <summary>
    ''' Shows the standard Logs Form. If possible the form will show the current active log file.
    ''' </summary>
    Public Sub showLogsForm()
        LogViewerModule.ShowLogs(Me)
    End Sub

    ''' <summary>
    ''' Displays the standard Settings Form.
    ''' </summary>
    ''' <param name="theSettingsSection">An enumeration value identifyng in which section of
    ''' the settings the currently executing program stores its settings. The Form will then
    ''' only display the settings configurable for this section.</param>
    ''' <param name="program">An enumeration value indicating which program is the top-most in the
    ''' current call chain. This will be used to determine which features of Advantage that are
    ''' unlocked will be shown on the form.</param>
    ''' <param name="programModule">An enumeration value indicating the operation of the program that
    ''' is active. This will be used to determine which features of Advantage that are
    ''' unlocked will be shown on the form.</param>
    Public Function showSettingsForm(ByVal theSettingsSection As Settings.SettingsSection, ByVal program As Licencing.ProgramTab, ByVal programModule As Licencing.Operation) As SettingsInformation
        Return Settings.ShowSettingsForm(theSettingsSection, program, programModule, Me)
    End Function

    ''' <summary>
    ''' Creates a new TcpCommClient with the callback method specified.
    ''' </summary>
    ''' <param name="callbackMethod">The method that handles processing Messages received
    ''' from the TCP connection that has been established.</param>
    Public Function createTcpClient(ByRef callbackMethod As TcpCommClient.ClientCallbackDelegate) As TcpCommClient
        Return New TcpCommClient(callbackMethod, Me)
    End Function

    ''' <summary>
    ''' The progress bar, status label and form are optional and default to Nothing. All
    ''' arguments are passed to ConnectWithProgress unchanged, together with this library
    ''' instance.
    ''' </summary>
    Public Function establishServerCommunication(ByVal isServerMode As Boolean, ByVal _productShortName As String, ByVal _productName As String, ByVal _requiredServerVersionMinimum As Integer, ByVal _callerApplicationVersion As String, Optional ByVal progressBarToUse As ProgressBar = Nothing, Optional ByVal statusLabelToUse As Label = Nothing, Optional ByVal frmPoaMenu As Form = Nothing) As ServerCommunication.ConnectionInformation
        Return ServerCommunication.ConnectWithProgress(isServerMode, Me, _productShortName, _productName, _requiredServerVersionMinimum, _callerApplicationVersion, progressBarToUse, statusLabelToUse, frmPoaMenu)
    End Function

    ''' <summary>
    ''' Disconnects whatever connection ServerCommunication holds for this library instance.
    ''' </summary>
    Public Sub closeServerCommunication()
        ServerCommunication.Disconnect(Me)
    End Sub

    ''' <summary>
    ''' Attempts to load an Excel document from the filename provided. This function should
    ''' handle both XLS and XLSX.
    ''' </summary>
    ''' <param name="filename">The filename of the Excel document to load.</param>
    ''' <param name="serialisedFilePath">The filename of the previously serialised file
    ''' created using ExcelDocument.deserialiseToFile.</param>
    ''' <returns>The newly loaded excel document.</returns>
    ''' <exception cref="RecoverableException">This exception is thrown if the XLS version of the document
    ''' cannot be read or there is a chance the format on disk has changed.</exception>
    Public Function getExcelFileContents(ByVal filename As String, ByVal serialisedFilePath As String) As ExcelDocument
        Return ExcelDocument.OpenFile(filename, serialisedFilePath, Me, False)
    End Function

    ''' <summary>
    ''' Attempts to load an Excel document from the filename provided. This function should
    ''' handle both XLS and XLSX.
    ''' </summary>
    ''' <param name="filename">The filename of the Excel document to load.</param>
    ''' <returns>The newly loaded excel document.</returns>
    Public Function getExcelFileContents(ByVal filename As String) As ExcelDocument
        ' Same as the two-argument overload with no serialised path. Cell contents are not
        ' read during the basic load.
        Return ExcelDocument.OpenFile(filename, Nothing, Me, False)
    End Function

    ''' <summary>
    '''  Attempts to load an Excel document from the filename provided. This function should
    ''' handle both XLS and XLSX.
    ''' </summary>
    ''' <param name="filename">The filename of the Excel document to load.</param>
    ''' <param name="retrieveCellContentsWhenLoadingBasicInformation">A boolean specifying whether
    ''' to read the contents of the Excel document cells at the same time.</param>
    ''' <returns>The newly loaded excel document.</returns>
    Public Function getExcelFileContents(ByVal filename As String, ByVal retrieveCellContentsWhenLoadingBasicInformation As Boolean) As ExcelDocument
        Return ExcelDocument.OpenFile(filename, Nothing, Me, retrieveCellContentsWhenLoadingBasicInformation)
    End Function

    ''' <summary>
    ''' Attempts to create a new excel document from scratch.
    ''' </summary>
    ''' <returns>The newly loaded excel document.</returns>
    Public Function getExcelFileContents() As ExcelDocument
        ' Passes Nothing for both paths. The summary says this creates a new document rather
        ' than loading one.
        Return ExcelDocument.OpenFile(Nothing, Nothing, Me, False)
    End Function

    ''' <summary>
    ''' Creates an ExcelDocument of the type specified. If creating an XLS file be
    ''' careful of the limits.
    ''' </summary>
    ''' <param name="type">The type of Excel document to create.</param>
    ''' <returns>The newly created Excel document.</returns>
    Public Function createExcelDocument(ByVal type As ExcelDocumentFileType) As ExcelDocument
        Return ExcelDocument.CreateDocument(type, Me)
    End Function

    ''' <summary>
    ''' Raised only through RaiseProgressChanged, which is Friend, so only code in this assembly
    ''' can report progress. Handlers run on whichever thread raises it, and the percentage is
    ''' passed on without a range check.
    ''' </summary>
    Public Event ProgressChanged(ByVal progressPercent As Integer, ByVal progressMessage As String)

    Friend Sub RaiseProgressChanged(ByVal progressPercent As Integer, ByVal progressMessage As String)
        RaiseEvent ProgressChanged(progressPercent, progressMessage)
    End Sub
End Class
