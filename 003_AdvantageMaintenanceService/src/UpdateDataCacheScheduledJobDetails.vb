''' <summary>
''' A serializable holder that groups a data cache row, the file's last-modified time, an update
''' type and a data file type, so they can travel together as one object.
''' </summary>
<Serializable()>
<System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Public Class UpdateDataCacheScheduledJobDetails
    Public Property dataCacheRow As DataCacheClasses.SageDataCacheFileData
    Public Property fileLastModifiedTime As Date
    Public Property updateType As DataCacheUpdateType
    Public Property dataFileType As DataCacheClasses.SageDataCacheFileType
    ''' <summary>
    ''' Leaves every property at its default value: Nothing for reference types and Date.MinValue
    ''' for the time.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' Friend, so only code in the same assembly can fill all four properties in one call.
    ''' </summary>
    Friend Sub New(dataCacheRow As DataCacheClasses.SageDataCacheFileData, fileLastModifiedTime As Date, updateType As DataCacheUpdateType, dataFileType As DataCacheClasses.SageDataCacheFileType)
        Me.dataCacheRow = dataCacheRow
        Me.fileLastModifiedTime = fileLastModifiedTime
        Me.updateType = updateType
        Me.dataFileType = dataFileType
    End Sub
End Class
