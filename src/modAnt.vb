' Holds module-wide product settings and a connection factory. DbConn prefers the ANT_CONEXION
' environment variable over the built-in connection string and opens the connection. On a SQL
' error it tries to start the product executable from the 32-bit Program Files folder, then the
' native one, and shows an error if both fail. It then exits the application, so callers get
' either an open connection or Nothing.
Imports System.Data.SqlClient
Module modAnt

    Public strProducto As String = "ANTBOF"
    Public strCarpeta As String = "ANT BOF"
    Public strEjecutable As String = "ANTBackOffice.exe"
    Public intproducto As Integer = 1
    Public strCarpeta2 As String = "ANT BackOffice"

    Public Function DbConn() As SqlConnection

        Dim strConexion As String = "data source=mssql2.gear.host;initial catalog=YOUR_DATABASE;password=YOUR_PASSWORD;persist security info=True;user id=YOUR_USER_ID;packet size=4096"
        ' Environ returns an empty string for an unset variable, so the built-in string is kept
        ' unless ANT_CONEXION holds text.
        If Len(Environ("ANT_CONEXION")) > 0 Then strConexion = Environ("ANT_CONEXION")

        If Len(strConexion) = 0 Then
            MessageBox.Show("Imposible conectarse a la base de datos", "Error de conexión", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Dim sql_conn As New SqlConnection(strConexion)

        Try
            sql_conn.Open()
        Catch sqlex As SqlException
            Try
                Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
            Catch appex As Exception
                Try
                    Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
                Catch appex2 As Exception
                    MessageBox.Show("El sistema no puede iniciar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Try

            ' This runs whether or not a launch succeeded; Application.Exit only asks message
            ' loops to stop, so Nothing is still returned to the caller.
            Application.Exit()
            Return Nothing
        End Try

        ' The caller owns this open connection and must close it.
        Return sql_conn

    End Function

End Module
