Imports Newtonsoft.Json

Module DisplayDefaults

  Friend PrimaryColor As System.Drawing.Color = System.Drawing.Color.FromArgb(0, 108, 103)
  Friend AccentColor As System.Drawing.Color = System.Drawing.Color.FromArgb(170, 228, 223)

  Public CurrentValue As String = Nothing

  ''' <summary>
  ''' Shared Json.NET settings: dates are converted to local time and written with a
  ''' resource-defined format, and members whose value is null are left out when serializing.
  ''' </summary>
  Friend JsonSettings As New JsonSerializerSettings() With {
    .DateTimeZoneHandling = DateTimeZoneHandling.Local,
    .DateFormatString = ResourceStrings.GetString(852984385),
    .NullValueHandling = NullValueHandling.Ignore
  }

End Module
