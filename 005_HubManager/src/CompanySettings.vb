#If Not _CALLED_FROM_HUB_MANAGER_GUI Then

Imports AdvantageCommonCode

''' <summary>
''' Holds one company's connection and contact settings as private fields with Get/Set method pairs,
''' plus shared routines that read and write a list of them to Settings, using key names that depend
''' on each company's position.
''' </summary>
Friend NotInheritable Class CompanySettings

#Region " Fields "

  ''' <summary>
  ''' Starts at -1 from the constructor; LoadCompanies sets it to the company's position, counting
  ''' from 0.
  ''' </summary>
  Private _index As Integer
  Private _companyName As String
  Private _isActive As Boolean
  ''' <summary>
  ''' Timeout, email and notes are neither read by LoadCompanies nor written by SaveCompanies, so
  ''' loaded companies keep the constructor values 0, empty and empty.
  ''' </summary>
  Private _timeout As Integer
  Private _server As String
  Private _database As String
  Private _userName As String
  Private _password As String
  Private _path As String
  Private _isEncrypted As Boolean
  Private _email As String
  Private _phone As String
  Private _address As String
  Private _country As String
  Private _isHidden As Boolean
  Private _notes As String
  Private _region As String
  Private _currency As String
  ''' <summary>
  ''' Starts at -1; LoadCompanies replaces a stored -1 with 8250 plus the index.
  ''' </summary>
  Private _port As Integer

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Sets every field through its setter. Email and notes start as empty strings while the other
  ''' text fields start as Nothing; index and port start at -1, and the Booleans start False.
  ''' </summary>
  Public Sub New()
    SetIndex(-1)
    SetCompanyName(Nothing)
    SetIsActive(False)
    SetTimeout(0)
    SetServer(Nothing)
    SetDatabase(Nothing)
    SetUserName(Nothing)
    SetPassword(Nothing)
    SetPath(Nothing)
    SetIsEncrypted(False)
    SetEmail(String.Empty)
    SetPhone(Nothing)
    SetAddress(Nothing)
    SetCountry(Nothing)
    SetIsHidden(False)
    SetNotes(String.Empty)
    SetRegion(Nothing)
    SetCurrency(Nothing)
    SetPort(-1)
  End Sub

#End Region

#Region " Properties "

  Friend Function GetIndex() As Integer
    Return _index
  End Function

  Friend Sub SetIndex(ByVal value As Integer)
    _index = value
  End Sub

  Friend Function GetCompanyName() As String
    Return _companyName
  End Function

  Friend Sub SetCompanyName(ByVal value As String)
    _companyName = value
  End Sub

  Friend Function GetIsActive() As Boolean
    Return _isActive
  End Function

  Friend Sub SetIsActive(ByVal value As Boolean)
    _isActive = value
  End Sub

  Friend Function GetTimeout() As Integer
    Return _timeout
  End Function

  Friend Sub SetTimeout(ByVal value As Integer)
    _timeout = value
  End Sub

  Friend Function GetServer() As String
    Return _server
  End Function

  Friend Sub SetServer(ByVal value As String)
    _server = value
  End Sub

  Friend Function GetDatabase() As String
    Return _database
  End Function

  Friend Sub SetDatabase(ByVal value As String)
    _database = value
  End Sub

  Friend Function GetUserName() As String
    Return _userName
  End Function

  Friend Sub SetUserName(ByVal value As String)
    _userName = value
  End Sub

  Friend Function GetPassword() As String
    Return _password
  End Function

  Friend Sub SetPassword(ByVal value As String)
    _password = value
  End Sub

  Friend Function GetPath() As String
    Return _path
  End Function

  Friend Sub SetPath(ByVal value As String)
    _path = value
  End Sub

  Friend Function GetIsEncrypted() As Boolean
    Return _isEncrypted
  End Function

  Friend Sub SetIsEncrypted(ByVal value As Boolean)
    _isEncrypted = value
  End Sub

  Friend Function GetEmail() As String
    Return _email
  End Function

  Friend Sub SetEmail(ByVal value As String)
    _email = value
  End Sub

  Friend Function GetPhone() As String
    Return _phone
  End Function

  Friend Sub SetPhone(ByVal value As String)
    _phone = value
  End Sub

  Friend Function GetAddress() As String
    Return _address
  End Function

  Friend Sub SetAddress(ByVal value As String)
    _address = value
  End Sub

  Friend Function GetCountry() As String
    Return _country
  End Function

  Friend Sub SetCountry(ByVal value As String)
    _country = value
  End Sub

  Friend Function GetIsHidden() As Boolean
    Return _isHidden
  End Function

  Friend Sub SetIsHidden(ByVal value As Boolean)
    _isHidden = value
  End Sub

  Friend Function GetNotes() As String
    Return _notes
  End Function

  Friend Sub SetNotes(ByVal value As String)
    _notes = value
  End Sub

  Friend Function GetRegion() As String
    Return _region
  End Function

  Friend Sub SetRegion(ByVal value As String)
    _region = value
  End Sub

  Friend Function GetCurrency() As String
    Return _currency
  End Function

  Friend Sub SetCurrency(ByVal value As String)
    _currency = value
  End Sub

  Friend Function GetPort() As Integer
    Return _port
  End Function

  Friend Sub SetPort(ByVal value As Integer)
    _port = value
  End Sub

#End Region

#Region " Functions "

  ''' <summary>
  ''' An index of 0 or less gives an empty suffix, so the first company uses the bare key names;
  ''' index 3 gives the resource separator followed by 3. LoadCompanies and SaveCompanies build the
  ''' same suffix inline for their indices.
  ''' </summary>
  Friend Shared Function BuildSettingsSuffix(ByVal index As Integer) As String

    Dim suffix As String

    If index <= 0 Then
      suffix = String.Empty
    Else
      suffix = ResourceStrings.GetString(-95969953) & index.ToString()
    End If

    Return suffix

  End Function

  ''' <summary>
  ''' Reads one company per licensed slot, from 0 to the licence's company count minus one; a count
  ''' of zero or less returns an empty list. Each company's index equals its position in the
  ''' returned list.
  ''' </summary>
  Friend Shared Function LoadCompanies() As List(Of CompanySettings)

    Dim company As CompanySettings
    Dim suffix As String
    Dim index As Integer
    Dim companies As New List(Of CompanySettings)

    For index = 0 To AdvantageCommonCode.Licencing.Licence.getLicence().companies - 1
      ' Same rule as BuildSettingsSuffix: bare key names for index 0, and the separator plus the
      ' number for every later index.
      suffix = ResourceStrings.GetString(-95969953) & index.ToString()
      If index = 0 Then
        suffix = String.Empty
      End If

      company = New CompanySettings
      company.SetIndex(index)
      ' Each key is a resource string plus the suffix. SaveCompanies uses the same resource ids
      ' for the same fields, so saved values reload into the fields they came from.
      company.SetIsActive(Settings.getBooleanValue(ResourceStrings.GetString(-96073982) & suffix))
      company.SetCompanyName(Settings.getValue(ResourceStrings.GetString(-96074639) & suffix))
      company.SetServer(Settings.getValue(ResourceStrings.GetString(-96074622) & suffix))
      company.SetDatabase(Settings.getValue(ResourceStrings.GetString(-96073918) & suffix))
      company.SetUserName(Settings.getValue(ResourceStrings.GetString(-96075314) & suffix))
      company.SetPassword(Settings.getValue(ResourceStrings.GetString(-96075374) & suffix))
      company.SetIsEncrypted(Settings.getBooleanValue(ResourceStrings.GetString(-96064301) & suffix))
      company.SetPath(Settings.getValue(ResourceStrings.GetString(-96064328) & suffix))
      company.SetPhone(Settings.getValue(ResourceStrings.GetString(-96064384) & suffix))
      company.SetAddress(Settings.getValue(ResourceStrings.GetString(-96063646) & suffix))
      company.SetIsHidden(Settings.getBooleanValue(ResourceStrings.GetString(-96006796) & suffix))
      company.SetCountry(Settings.getValue(ResourceStrings.GetString(-96006807) & suffix))
      company.SetRegion(Settings.getValue(ResourceStrings.GetString(-96006817) & suffix))
      company.SetCurrency(Settings.getValue(ResourceStrings.GetString(-96006835) & suffix))
      ' CInt throws on a blank or non-numeric stored value, which ends the whole load. A stored -1
      ' is replaced by 8250 plus the index, so index 2 gets port 8252.
      company.SetPort(CInt(Settings.getValue(ResourceStrings.GetString(-96063676) & suffix)))
      If company.GetPort() = -1 Then
        company.SetPort(8250 + index)
      End If

      companies.Add(company)
    Next

    Return companies

  End Function

  ''' <summary>
  ''' Writes companies by list position, not by GetIndex, so reordering the list moves their
  ''' settings to other key suffixes; only positions 0 to Count minus 1 are written. Booleans and
  ''' the port are stored as their CStr text, such as True or 8252.
  ''' </summary>
  Friend Shared Sub SaveCompanies(ByVal companies As List(Of CompanySettings))

    For index As Integer = 0 To companies.Count - 1
      Dim suffix As String = ResourceStrings.GetString(-95969953) & index.ToString()
      If index = 0 Then
        suffix = String.Empty
      End If

      Settings.setValue(ResourceStrings.GetString(-96073982) & suffix, CStr(companies(index).GetIsActive()))
      Settings.setValue(ResourceStrings.GetString(-96074639) & suffix, companies(index).GetCompanyName())
      Settings.setValue(ResourceStrings.GetString(-96074622) & suffix, companies(index).GetServer())
      Settings.setValue(ResourceStrings.GetString(-96073918) & suffix, companies(index).GetDatabase())
      Settings.setValue(ResourceStrings.GetString(-96075314) & suffix, companies(index).GetUserName())
      Settings.setValue(ResourceStrings.GetString(-96075374) & suffix, companies(index).GetPassword())
      Settings.setValue(ResourceStrings.GetString(-96064301) & suffix, CStr(companies(index).GetIsEncrypted()))
      Settings.setValue(ResourceStrings.GetString(-96064328) & suffix, companies(index).GetPath())
      Settings.setValue(ResourceStrings.GetString(-96064384) & suffix, companies(index).GetPhone())
      Settings.setValue(ResourceStrings.GetString(-96063646) & suffix, companies(index).GetAddress())
      Settings.setValue(ResourceStrings.GetString(-96006796) & suffix, CStr(companies(index).GetIsHidden()))
      Settings.setValue(ResourceStrings.GetString(-96006807) & suffix, companies(index).GetCountry())
      Settings.setValue(ResourceStrings.GetString(-96006817) & suffix, companies(index).GetRegion())
      Settings.setValue(ResourceStrings.GetString(-96006835) & suffix, companies(index).GetCurrency())
      Settings.setValue(ResourceStrings.GetString(-96063676) & suffix, CStr(companies(index).GetPort()))
    Next

  End Sub

#End Region

End Class
#End If
