Namespace My.Resources
    ''' <summary>
    ''' The request types of the licence server messages built in JsonManipulation. The project's
    ''' resource file is not in the repository and 001 builds the same messages with hidden strings,
    ''' so each value is what 001's decoder returns for its copy: the number, as text.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Friend ReadOnly Property RequestMessageTypeEmailAddressActivation As String = "852995193"
        Friend ReadOnly Property RequestMessageTypeEmailAddressRegistration As String = "852995432"
        Friend ReadOnly Property RequestMessageTypeSupportActivation As String = "852995378"
        Friend ReadOnly Property RequestMessageTypeLicenceRequest As String = "852995286"
        Friend ReadOnly Property RequestMessageTypeLatestVersion As String = "852995324"
        Friend ReadOnly Property RequestMessageTypeGetAllUsers As String = "852995227"
        Friend ReadOnly Property RequestMessageTypeBillingUpdate As String = "852995164"
    End Module
End Namespace
