' BORROWED, NOT THE PROJECT'S CODE: minimal copies of area B's types (data cache, record sets)
' whose own files are still in NotCompilingYet, holding only the members that the compiling files
' call. Each copy goes when its owner's file compiles.

Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Threading
Imports SQLighter
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports AdvantageCommonCode

' skeleton of DataCacheRefresher.vb
Friend NotInheritable Class DataCacheRefresher
    Private Shared cachedTables As List(Of String)
    Private Shared cacheInfo As Dictionary(Of String, CacheBuffer)
    Private Shared fileWatchers As Dictionary(Of String, FileSystemWatcher)
    Private Shared threadContext As IndexHolder
    Private Shared initialDataLoadDone As Boolean
    Private Shared initialDataLoadDoneLock As Object
    Private Shared companyDatabaseLock As Object
    Private Shared companyDataCachesInProgress As List(Of String)
    Friend Sub New(service As BackgroundServiceManagement.BackgroundService, context As IndexHolder)
End Sub
    Friend Shared Function IsInitialLoadComplete() As Boolean
Throw New NotSupportedException()
End Function
    Friend Sub Execute()
Throw New NotSupportedException()
End Sub
    Private Sub waitForInitialisationComplete()
Throw New NotSupportedException()
End Sub
    Private Sub startCompanyDatabaseCache()
Throw New NotSupportedException()
End Sub
    Private Sub refreshLocalCacheFiles()
Throw New NotSupportedException()
End Sub
    Private Sub startLicensedModuleProcessing(dataCacheFilesConfig As List(Of CacheFileSettings))
Throw New NotSupportedException()
End Sub
    Private Sub checkForChangedFiles(dataCacheFilesConfig As List(Of CacheFileSettings), config As FilterOptions)
Throw New NotSupportedException()
End Sub
    Private Sub loadCacheFiles(ByRef dataCacheFilesConfig As List(Of CacheFileSettings), config As FilterOptions, priorToLoad As Boolean, loadOrder As Integer)
Throw New NotSupportedException()
End Sub
    Private Function processCacheFile(ByRef cacheFile As CacheFileSettings, folder As String) As Boolean
Throw New NotSupportedException()
End Function
    Private Shared Sub doInitialDataLoad(cacheFile As CacheFileSettings, fileData As SageDataCacheFileData, folder As String)
Throw New NotSupportedException()
End Sub
    Private Shared Sub refreshInMemoryData(cacheFile As CacheFileSettings)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub HandleFileChanged(tableName As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub LoadProcessTables(processKind As ModuleNameHelper.ModuleKind)
Throw New NotSupportedException()
End Sub
    Private Sub watchTable(ByVal filePath As String)
Throw New NotSupportedException()
End Sub
    Private Sub stopWatchingTables()
Throw New NotSupportedException()
End Sub
    Private Sub removeOldTables()
Throw New NotSupportedException()
End Sub
    Private Function getDataCacheConfigFromDB() As List(Of CacheFileSettings)
Throw New NotSupportedException()
End Function
    Friend Shared Function FindDataFile(ByVal key As String) As CacheFileSettings
Throw New NotSupportedException()
End Function
    Friend Shared Function GetBooleanFlag(ByVal key As String) As Boolean
Throw New NotSupportedException()
End Function
    Private Shared Function getListFromDatabase(ByVal key As String, ByVal logContext As Integer) As List(Of String)
Throw New NotSupportedException()
End Function
    Friend Shared Sub SetListMembership(ByVal entry As String, ByVal key As String, ByVal include As Boolean, ByVal logContext As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function ListContains(ByVal entry As String, ByVal key As String, ByVal logContext As Integer) As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Sub RunServiceCommand(ByVal command As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Function CheckCommandResult(ByVal command As String) As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Sub SaveFileData(ByRef fileData As SageDataCacheFileData)
Throw New NotSupportedException()
End Sub
    Private Shared Function isCachedTable(ByVal tablename As String) As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Function LoadFileData(sageDataPath As String, ByVal tablename As String) As SageDataCacheFileData
Throw New NotSupportedException()
End Function
    Friend Shared Function AnyDataCached() As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Function ReadSettingValue(key As String) As String
Throw New NotSupportedException()
End Function
    Friend Shared Function LoadFilesForTable(ByVal key As String) As List(Of CacheFileSettings)
Throw New NotSupportedException()
End Function
    Friend Shared Sub RegisterTable(ByVal tableName As String, ByVal processBy As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub RunGuardedProcess(tableName As String, records As RecordBatch, sageDataType As Integer)
Throw New NotSupportedException()
End Sub
    Private Shared Function companyDataCacheInProgress(login As String) As Boolean
Throw New NotSupportedException()
End Function
    Private Shared Sub addCompanyDataCacheInProgress(login As String)
Throw New NotSupportedException()
End Sub
    Private Shared Sub removeCompanyDataCacheInProgress(login As String)
Throw New NotSupportedException()
End Sub
    Private Shared Sub notifyModules(tableName As String, records As RecordBatch, sageDataType As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub ProcessWhenReady(ByVal key As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Function WaitForInitialLoad(ByVal description As String, ByVal timeoutMessage As String) As Boolean
Throw New NotSupportedException()
End Function
    Public Delegate Function ConditionCheck() As Boolean
End Class

