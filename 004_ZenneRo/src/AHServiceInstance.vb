Imports ZenneRo.SQLDBConnectors.SQLDBConnectors
Imports Newtonsoft.Json
Imports System.Data.Common
Partial Public Class AHServiceInstance

End Class
