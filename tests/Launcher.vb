Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the real frmLaunchBOF in a message loop of its own, as its Main does, with the SQL Server
' stand-in from stubs/ over the schema from src/, the install folder holding the main program's
' stand-in, the settings in the tests' own registry (HOME in test.runsettings), and the update
' server on 127.0.0.1. It answers the launcher's message boxes (Yes, else OK) and keeps their text.
Public Class Launcher
    Implements IDisposable

    Public Const InstallRoot As String = "/VELVERO Technology Company/"
    Public Const Install As String = InstallRoot & "ANT BOF/"
    Public ReadOnly Messages As New List(Of String)
    Public Form As frmLaunchBOF
    ReadOnly connection As String
    ReadOnly server As Process
    ReadOnly dataFolder As String
    ReadOnly shown As New ManualResetEvent(False)
    ReadOnly ended As New ManualResetEvent(False)
    Shared ReadOnly starts As New Concurrent.BlockingCollection(Of Launcher)
    Shared ReadOnly window As Thread = WindowThread()
    ReadOnly webs As New List(Of TcpListener)
    ' Set, the update server resets the connection halfway through each archive.
    Public Cut As Boolean

    ' A fresh start: only the given activation record, the install folder, an empty database.
    Sub New(Optional activation As String = "EMPRESA UNO:LIC1", Optional database As Boolean = True)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings\ANT", False)
        If activation IsNot Nothing Then SaveSetting("ANT", "SystemInfo", strProducto, activation)
        If Directory.Exists(InstallRoot) Then Directory.Delete(InstallRoot, True)
        Directory.CreateDirectory(Install)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strEjecutable), Install & strEjecutable)
        strCarpeta = "ANT BOF"
        Dim port = FreePort()
        connection = "data source=127.0.0.1," & port & ";user id=test;password=test"
        Environment.SetEnvironmentVariable("ANT_CONEXION", connection)
        If database Then
            dataFolder = Path.Combine(Path.GetTempPath(), "launchbof-tests-" & port)
            Dim base = AppDomain.CurrentDomain.BaseDirectory
            server = Process.Start(New ProcessStartInfo(Path.Combine(base, "SqlServerStandIn.exe"), port & " """ & dataFolder & """ """ & Path.Combine(base, "schema.sql") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Do
                Dim line = server.StandardOutput.ReadLine()
                If line Is Nothing OrElse line.StartsWith("listening") Then Exit Do
            Loop
        End If
    End Sub

    Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ' Mono ties Windows Forms' synchronization context to the first thread that runs a message
    ' loop, so that the background worker reports back there: every launcher runs on that one.
    Shared Function WindowThread() As Thread
        Dim t As New Thread(Sub()
                                For Each l In starts.GetConsumingEnumerable()
                                    l.Form = New frmLaunchBOF()
                                    AddHandler l.Form.Shown, Sub() l.shown.Set()
                                    Application.Run(l.Form)
                                    l.ended.Set()
                                Next
                            End Sub)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    Sub Start()
        starts.Add(Me)
        Dim answering As New Thread(AddressOf Answer)
        answering.IsBackground = True
        answering.Start()
    End Sub

    Sub Answer()
        Dim boxType = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)
        Dim answered As New HashSet(Of Form)
        While Not ended.WaitOne(100)
            Try
                For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType() Is boxType AndAlso f.IsHandleCreated).ToList()
                    If Not answered.Add(box) Then Continue For
                    SyncLock Messages
                        Messages.Add(CStr(boxType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    End SyncLock
                    Dim yesNo = CType(boxType.GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box), MessageBoxButtons) = MessageBoxButtons.YesNo
                    box.BeginInvoke(Sub() box.DialogResult = If(yesNo, DialogResult.Yes, DialogResult.OK))
                Next
            Catch ex As InvalidOperationException
            End Try
        End While
    End Sub

    ' True when the launcher has ended its message loop.
    Function Exited() As Boolean
        Return ended.WaitOne(30000)
    End Function

    ' Runs on the window's thread once it is shown.
    Function Ui(Of T)(f As Func(Of T)) As T
        shown.WaitOne(30000)
        Return CType(Form.Invoke(f), T)
    End Function

    Sub Ui(f As Action)
        Ui(Function()
               f()
               Return True
           End Function)
    End Sub

    Function WaitMessages(count As Integer) As List(Of String)
        Dim until = DateTime.Now.AddSeconds(30)
        While Messages.Count < count AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        Return Messages
    End Function

    ' True once the launcher's download worker has ended.
    Function Idle() As Boolean
        Dim worker = CType(GetType(frmLaunchBOF).GetField("_bgwDescarga", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), ComponentModel.BackgroundWorker)
        Dim until = DateTime.Now.AddSeconds(30)
        While worker.IsBusy AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        Return Not worker.IsBusy
    End Function

    ' True once the main program's stand-in has written its line.
    Function Started(Optional folder As String = Install) As Boolean
        Dim until = DateTime.Now.AddSeconds(30)
        While Not File.Exists(folder & "started.txt") AndAlso DateTime.Now < until
            Thread.Sleep(100)
        End While
        Return File.Exists(folder & "started.txt")
    End Function

    ' Runs SQL on the stand-in with the values as @p0, @p1, ...; returns the rows.
    Function Sql(text As String, ParamArray values() As Object) As List(Of Object())
        Using c As New SqlConnection(connection)
            c.Open()
            Dim cmd As New SqlCommand(text, c)
            For n = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & n, values(n))
            Next
            Dim rows As New List(Of Object())
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Using
    End Function

    ' LIC1 registered for this machine at the given version; the local settings at version 0.
    Sub Registered(version As Integer)
        Sql("INSERT INTO launcher (launch_id, prodlaun_id, pais_id, zonalaun_id, techusu_id, arealaun_id, launch_maquina, launch_nombre, launch_licencia, launch_version, launch_estatus) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
            3, intproducto, 52, 1, 7, 1, Environment.MachineName, "JUAN", "LIC1", version, 0)
        SaveSetting("ANT", strProducto & "LIC1", "VERSION", "0")
        SaveSetting("ANT", strProducto & "LIC1", "NOMVERSION", "BackOffice 1.1")
    End Sub

    Sub Pending(description As String, url As String, Optional file As String = "upd.zip", Optional name As String = "ANTBackOffice.exe", Optional ext As String = "exe", Optional folder As String = "", Optional launch As Integer = 3)
        Sql("INSERT INTO launcher_descarga (launch_id, laundes_descripcion, laundes_url, laundes_archivo, laundes_nombre, laundes_ext, laundes_directorio, laundes_version_prod, laundes_estatus) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
            launch, description, url, file, name, ext, folder, "BackOffice 2.0", 0)
    End Sub

    ' Serves a zip of the given name and content pairs on 127.0.0.1; returns its address.
    Function Serve(ParamArray entries() As Object) As String
        Dim zip As New MemoryStream()
        Using z As New ZipOutputStream(zip)
            For n = 0 To entries.Length - 1 Step 2
                z.PutNextEntry(New ZipEntry(CStr(entries(n))))
                Dim bytes = If(TypeOf entries(n + 1) Is String, Text.Encoding.UTF8.GetBytes(CStr(entries(n + 1))), CType(entries(n + 1), Byte()))
                z.Write(bytes, 0, bytes.Length)
            Next
        End Using
        Dim content = zip.ToArray()
        Dim web As New TcpListener(IPAddress.Loopback, 0)
        web.Start()
        webs.Add(web)
        Dim serving As New Thread(Sub()
                                      Try
                                          Do
                                              Using client = web.AcceptSocket()
                                                  Dim stream As New NetworkStream(client)
                                                  Dim request As New StreamReader(stream)
                                                  While request.ReadLine() <> ""
                                                  End While
                                                  Dim head = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & content.Length & vbCrLf & vbCrLf)
                                                  stream.Write(head, 0, head.Length)
                                                  stream.Write(content, 0, If(Cut, content.Length \ 2, content.Length))
                                                  If Cut Then client.LingerState = New LingerOption(True, 0)
                                              End Using
                                          Loop
                                      Catch ex As Exception
                                      End Try
                                  End Sub)
        serving.IsBackground = True
        serving.Start()
        Return "http://127.0.0.1:" & CType(web.LocalEndpoint, IPEndPoint).Port & "/upd.zip"
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing AndAlso Not ended.WaitOne(0) Then
            Form.BeginInvoke(Sub() Application.Exit())
            ended.WaitOne(30000)
        End If
        For Each listener In webs
            listener.Stop()
        Next
        If server IsNot Nothing Then server.Kill()
        If dataFolder IsNot Nothing AndAlso Directory.Exists(dataFolder) Then Directory.Delete(dataFolder, True)
    End Sub
End Class
