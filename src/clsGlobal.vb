Imports System.Configuration
Imports Newtonsoft.Json

Public Module clsGlobal

    Public Function MainDSN() As String
        ' Throws NullReferenceException when the config has no MainDSN entry.
        Return ConfigurationManager.ConnectionStrings("MainDSN").ConnectionString
    End Function

    Public Function DataTable2JSON(ByVal dt As DataTable) As String
        ' Rows become a JSON array of objects keyed by column name.
        Return JsonConvert.SerializeObject(dt)
    End Function

End Module
