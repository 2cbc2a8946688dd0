Imports System.Data.OleDb
''' <summary>
''' Opens the Ver5 Access file Sp_dbv50.mdb in the program's folder.
''' </summary>
Public Class ClsAccessDB
    Private strDBFile As String = IO.Path.Combine(Application.StartupPath, "Sp_dbv50.mdb")

    ''' <summary>
    ''' Returns the open connection, or Nothing after showing the error.
    ''' </summary>
    Public Function Open() As OleDbConnection
        Dim oConn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBFile)
        Try
            oConn.Open()
        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsAccessDB:Open", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
        Return oConn
    End Function
End Class
