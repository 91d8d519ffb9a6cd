''' <summary>
''' Answers licensing checks by linear scans of JsonSettings lists: modules come from the current
''' licence, product actions from the current user.
''' </summary>
Friend Module LicenceLookup
    Friend Function IsModuleLicensed(ByVal c As AdvantageCommonCode.Licencing.Operation) As Boolean
        ' Matches on id alone, so an empty list gives False.
        For Each m In JsonSettings.CurrentLicence.licencedModules
            If m.id = c.id Then
                Return True
            End If
        Next
        Return False
    End Function

    Friend Function IsProductActionLicensed(ByVal c As AdvantageCommonCode.Licencing.ProductAction.ProductActions) As Boolean
        For Each m In JsonSettings.CurrentUser.licencedProductActions
            ' Compares each id directly with the enum value c itself.
            If m.id = c Then
                Return True
            End If
        Next
        Return False
    End Function
End Module
