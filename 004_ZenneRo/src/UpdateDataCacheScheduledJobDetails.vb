''' <summary>
''' Serializable holder that bundles a data-cache file row with its last-modified time, an update
''' type and a file type. The Friend constructor fills all four values at once, while the public one
''' leaves them unset for later assignment through the properties. Each property reads and writes
''' its own private field with no checks.
''' </summary>
<Serializable()> <Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
Public Class UpdateDataCacheScheduledJobDetails

    ''' <summary>
    ''' Each backing field is reached only through the property of the same name below.
    ''' </summary>
    Private _dataCacheRow As DataCacheClasses.SageDataCacheFileData
    Private _fileLastModifiedTime As DateTime
    Private _updateType As DataCacheUpdateType
    Private _dataFileType As DataCacheClasses.SageDataCacheFileType

    ''' <summary>
    ''' Leaves every field at its default, such as DateTime.MinValue for the time.
    ''' </summary>
    Public Sub New()
    End Sub

    Friend Sub New(dataCacheRow As DataCacheClasses.SageDataCacheFileData, fileLastModifiedTime As DateTime, updateType As DataCacheUpdateType, dataFileType As DataCacheClasses.SageDataCacheFileType)
        ' Me.dataCacheRow names the property, not the parameter of the same name, so each argument
        ' goes through its setter into the matching field.
        Me.dataCacheRow = dataCacheRow
        Me.fileLastModifiedTime = fileLastModifiedTime
        Me.updateType = updateType
        Me.dataFileType = dataFileType
    End Sub

    Public Property dataCacheRow As DataCacheClasses.SageDataCacheFileData
        Get
            Return _dataCacheRow
        End Get
        Set(value As DataCacheClasses.SageDataCacheFileData)
            _dataCacheRow = value
        End Set
    End Property

    Public Property fileLastModifiedTime As DateTime
        Get
            Return _fileLastModifiedTime
        End Get
        Set(value As DateTime)
            _fileLastModifiedTime = value
        End Set
    End Property

    Public Property updateType As DataCacheUpdateType
        Get
            Return _updateType
        End Get
        Set(value As DataCacheUpdateType)
            _updateType = value
        End Set
    End Property

    Public Property dataFileType As DataCacheClasses.SageDataCacheFileType
        Get
            Return _dataFileType
        End Get
        Set(value As DataCacheClasses.SageDataCacheFileType)
            _dataFileType = value
        End Set
    End Property

End Class
