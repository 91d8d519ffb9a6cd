Imports System.Windows.Forms

Friend Module AboutModule

  Private about As FrmAbout = Nothing


  ''' <summary>
  ''' Each call builds a new FrmAbout held in the module field, shows it modally and, once it
  ''' closes, returns the form's IsLicenceUpdated result.
  ''' </summary>
  Friend Function ShowAboutDialog(ByVal company As String, ByVal product As String, ByVal version As String, ByVal logo_path As String, ByRef library As AdvantageCommonCodeLibrary, ByVal allow_mail As Boolean, ByVal from_version As Boolean) As Boolean


    If library Is Nothing OrElse Not library.isValid() Then
      Throw New FatalException(ResourceStrings.GetString(852984789))
    End If

    about = New FrmAbout

    ' OnFormLoad runs only when from_version is True, and it runs before the details are passed to
    ' the form.
    If from_version Then
      about.OnFormLoad()
    End If

    about.SetAboutDetails(company, product, version, logo_path, allow_mail)
    about.ShowDialog()

    Return about.IsLicenceUpdated()


  End Function

End Module
