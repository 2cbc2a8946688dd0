''' <summary>
''' Connection strings of the SQL Server instances: the Ver6 databases are on SCHOOLPRO, the Ver5
''' SQL databases on SQLEXPRESS. The sa passwords come from the settings (App.config).
''' </summary>
Public Class ClsDB
    Public Function GetServerConnection(ByVal DbName As String) As String
        Dim InstanceName As String = ""
        Dim ps As String = ""
        If String.Compare(DbName, "Sp_dbv60sql", True) = 0 Or String.Compare(DbName, "未返却図書60sql", True) = 0 Then
            InstanceName = "(local)\SCHOOLPRO"
            ps = Configuration.ConfigurationManager.AppSettings("SA_PASSWORD_SCHOOLPRO")
        Else
            InstanceName = "(local)\SQLEXPRESS"
            ps = Configuration.ConfigurationManager.AppSettings("SA_PASSWORD_SQLEXPRESS")
        End If

        ' No pooling: a restore kills the sessions in its databases, and a pooled connection would
        ' come back dead in the next run.
        Return "Data Source = " & InstanceName & ";Initial Catalog = " & DbName & ";User ID = sa;Password = " & ps & ";Connect Timeout=60;Pooling=False;"
    End Function
End Class
