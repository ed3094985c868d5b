Imports System.Data.SqlClient
Imports ICSharpCode.SharpZipLib.Zip.Compression
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Net
Imports System.IO

''' <summary>
''' Decides at start-up whether this computer's licenses are registered on the server and registers
''' them if not. It compares each license's locally stored version with the server's. Then it either
''' starts the installed program, or downloads and unpacks update archives on bgwDescarga before
''' starting it. State moves through the class fields: Validar and ExtraerLicencia fill the license
''' arrays, Analizador sets indiceAct and actual, and InsertaRegistro sets actGeneral. The worker's
''' completion handler reads all of them to decide what to save and what to start.
''' </summary>
Public Class frmLaunchBOF
    'Declaracion de variables
    Dim intRazonesSociales As Integer = 0
    ''' <summary>
    ''' Business names parsed from the activation string, each one closed by a ":" separator. The
    ''' index matches licencia and strNombreKeyTabla. There are 16 slots (0 to 15), so a seventeenth
    ''' entry raises IndexOutOfRangeException during parsing.
    ''' </summary>
    Dim razonSocial(15) As String
    ''' <summary>
    ''' License codes, each one closed by "@" or by the end of the activation string. Every launcher
    ''' query sends one of them as launch_licencia.
    ''' </summary>
    Dim licencia(15) As String
    ''' <summary>
    ''' Registry section name for each license: the product key followed by the license code. Each
    ''' section holds that license's VERSION and NOMVERSION values.
    ''' </summary>
    Dim strNombreKeyTabla(15) As String

    ''' <summary>
    ''' Count of business names parsed. Every later loop over licenses runs from 0 to i - 1, so
    ''' names and licenses are expected to come in pairs. The counters are never reset, so parsing
    ''' can only run once per form.
    ''' </summary>
    Dim i As Integer = 0
    ''' <summary>
    ''' Count of license codes parsed; it advances independently of i.
    ''' </summary>
    Dim j As Integer = 0
    ''' <summary>
    ''' Local VERSION of the license being checked in Analizador, read from the registry and
    ''' compared with the server maximum.
    ''' </summary>
    Dim version As Integer
    ''' <summary>
    ''' Stored as launch_maquina, so registrations and versions are tracked per license and per
    ''' computer.
    ''' </summary>
    Dim strComputerName As String = My.Computer.Name
    ''' <summary>
    ''' True at an index when the server has no launcher row for that license on this computer; it
    ''' drives the registration path and the registry defaults written afterwards.
    ''' </summary>
    Dim sinRegistro(15) As Boolean
    ''' <summary>
    ''' Index of the license whose update will be applied. When several licenses are behind,
    ''' Analizador keeps the last one it finds.
    ''' </summary>
    Dim indiceAct As Integer
    ''' <summary>
    ''' Server maximum version per license. After a successful update, the completion handler stores
    ''' versionAct(indiceAct) as the new local VERSION.
    ''' </summary>
    Dim versionAct(15) As Integer
    ''' <summary>
    ''' launch_id of the launcher row being updated. It filters the pending download rows and
    ''' receives the status changes after a successful update.
    ''' </summary>
    Dim actual As Integer = 0
    ''' <summary>
    ''' Set only when DoWork processes every download row without leaving early. Without it, the
    ''' completion handler neither saves anything nor starts the program.
    ''' </summary>
    Dim bDescarga As Boolean = False
    ''' <summary>
    ''' True when the install folder was found under ProgramFilesX86 and False when it was found
    ''' under ProgramFiles. Every path the download builds picks its root from this flag.
    ''' </summary>
    Dim x86 As Boolean = True
    ''' <summary>
    ''' Version name taken from the last exe download row extracted. It is saved as NOMVERSION only
    ''' when it is not empty.
    ''' </summary>
    Dim nombreVersion As String = ""
    ''' <summary>
    ''' Set after InsertaRegistro registers new licenses. It makes DoWork fetch every download row
    ''' keyed by the product id instead of only pending ones, and makes the completion handler skip
    ''' the status updates.
    ''' </summary>
    Dim actGeneral As Boolean = False

    'Aqui se carga el sistema
    Private Sub frmLaunchBOF_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Lets bgwDescarga_DoWork set Enabled, Focus and Text on buttons and labels directly from
        ' the worker thread. Only the progress bar is updated through Invoke.
        CheckForIllegalCrossThreadCalls = False
        ' Validar locates the install folder and then calls ExtraerLicencia, which either shows
        ' the registration controls or hands off to Analizador, so the whole start-up decision
        ' runs inside Load.
        Call Validar()
        txtUsuario.Focus()
    End Sub

    ''' <summary>
    ''' Fills the area combo used by the registration step. The chosen arealaun_id becomes the
    ''' arealaun_id of the launcher rows written by InsertaRegistro.
    ''' </summary>
    Private Sub Area()
        ' The combo is unbound before clearing, because Items.Clear throws while a DataSource is
        ' set.
        cmbArea.DataSource = Nothing
        cmbArea.Items.Clear()
        cmbArea.Text = ""
        cmbArea.SelectedValue = ""

        ' When DbConn returns Nothing the combo stays empty, and btnAceptar then refuses to
        ' continue because the area text is empty.
        Dim REG As SqlConnection = DbConn()
        Dim REGCOM As SqlCommand
        If Not REG Is Nothing Then
            REGCOM = New SqlCommand

            REGCOM.Connection = REG
            Dim sql As String = "SELECT * FROM area_launcher "
            REGCOM.CommandText = sql

            Dim REGDA As New SqlDataAdapter
            REGDA.SelectCommand = REGCOM
            Dim REGDS As New DataSet
            REGDA.Fill(REGDS, "Area")

            ' ValueMember and DisplayMember are set before DataSource so the binding picks up both
            ' columns at once.
            cmbArea.ValueMember = "arealaun_id"
            cmbArea.DisplayMember = "arealaun_nombre"
            cmbArea.DataSource = REGDS.Tables("Area")
            ' Binding selects the first row. Clearing the text afterwards leaves no visible
            ' choice, so the length check in btnAceptar makes the user pick an area.
            cmbArea.Text = ""

            ' The DataSet keeps the rows after the connection closes, so the combo stays filled.
            REG.Close()
        End If
    End Sub

    ''' <summary>
    ''' Requires an activation string in the registry, then finds the install folder. Four
    ''' candidates are tried in order: ProgramFilesX86 with strCarpeta, ProgramFiles with
    ''' strCarpeta, ProgramFilesX86 with strCarpeta2, and ProgramFiles with strCarpeta2. The first
    ''' one that exists wins.
    ''' </summary>
    Private Sub Validar()
        ' Only the length is used here. Zero means no activation string is saved under SystemInfo
        ' for this product, whether the key is missing or empty.
        intRazonesSociales = Len(GetSetting("ANT", "SystemInfo", strProducto, ""))
        If intRazonesSociales = 0 Then
            MessageBox.Show("Es necesario activar el sistema ANT BackOffice.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            ' Application.Exit does not stop the running method, so Exit Sub is still needed to
            ' keep ExtraerLicencia from running.
            Application.Exit()
            Exit Sub
        Else
            If Not System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\") Then
                ' Tentatively switches to the ProgramFiles root; the flag stays False if the next
                ' check finds the folder there.
                x86 = False
                If Not System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\") Then
                    x86 = True
                    ' strCarpeta is replaced for the rest of the run, so every later path, the
                    ' update label and the started executable use the alternative folder name.
                    strCarpeta = strCarpeta2
                    If Not System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\") Then
                        x86 = False
                        If Not System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\") Then
                            MessageBox.Show("El sitema no encontró la ruta: VELVERO Technology Company\" & strCarpeta & "\", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ' Same as above: Exit Sub keeps the method from falling through to
                            ' ExtraerLicencia after the exit request.
                            Application.Exit()
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If
        Call ExtraerLicencia()
    End Sub

    'Obtener la licencia
    Private Sub ExtraerLicencia()
        ' One-based character position, as Mid expects, running over the whole activation string.
        Dim int As Integer = 1
        Dim strActivacion As String = ""
        Dim temp As String = ""

        ' Re-read so the loop bound is the string length in characters, not a count of licenses.
        intRazonesSociales = Len(GetSetting("ANT", "SystemInfo", strProducto, ""))
        strActivacion = GetSetting("ANT", "SystemInfo", strProducto, "")

        ' Example with "Norte:AB12@Sur:CD34". "Norte" ends at ":", giving razonSocial(0) = "Norte"
        ' and i = 1. "AB12" ends at "@", giving licencia(0) = "AB12" and j = 1. "Sur" gives
        ' razonSocial(1) and i = 2. At the last character "4", temp becomes "CD34", giving
        ' licencia(1) and j = 2.
        While int <= intRazonesSociales
            ' The third condition sends the last character to the else branch even when it is an
            ' ordinary character, so the final license is closed without a trailing "@".
            If Mid(strActivacion, int, 1) <> "@" And Mid(strActivacion, int, 1) <> ":" And int <> intRazonesSociales Then
                temp = temp + Mid(strActivacion, int, 1)
            Else
                If Mid(strActivacion, int, 1) = ":" Then
                    ' The text collected so far becomes a business name, and the next characters
                    ' start a new field.
                    razonSocial(i) = temp
                    temp = ""
                    i = i + 1
                Else
                    ' At the last character this keeps the character as part of the license, while
                    ' a closing "@" is dropped.
                    If Mid(strActivacion, int, 1) <> "@" Then
                        temp = temp + Mid(strActivacion, int, 1)
                    End If

                    licencia(j) = temp
                    ' The registry section for this license is the product key joined with the
                    ' code. For example, license "AB12" gets the product key followed by "AB12".
                    strNombreKeyTabla(j) = strProducto & temp
                    temp = ""
                    j = j + 1
                End If
            End If
            int = int + 1
        End While

        Dim registros As Integer
        Dim REGCOM As SqlCommand
        Dim REG As SqlConnection = DbConn()
        Dim trans As SqlTransaction
        If Not REG Is Nothing Then
            ' Only counting queries run inside this transaction, and the connection is closed
            ' afterwards.
            trans = REG.BeginTransaction(IsolationLevel.ReadCommitted)
            REGCOM = New SqlCommand
            REGCOM.Connection = REG
            REGCOM.Transaction = trans
            ' A timeout of 0 lets each query wait without a time limit.
            REGCOM.CommandTimeout = 0
            For int = 0 To i - 1
                ' Counting is enough here: zero rows means this license is not yet registered on
                ' this computer for the product.
                Dim strsql As String = "SELECT COUNT (*) FROM launcher WHERE launch_licencia=@licencia AND launch_maquina=@maquina AND prodlaun_id=" & intproducto
                REGCOM.CommandText = strsql
                REGCOM.Parameters.Clear()
                ' If(..., "") sends an empty string when the slot was never filled, rather than
                ' passing Nothing to AddWithValue.
                REGCOM.Parameters.AddWithValue("@licencia", If(licencia(int), ""))
                REGCOM.Parameters.AddWithValue("@maquina", strComputerName)
                Try
                    registros = REGCOM.ExecuteScalar()
                Catch ex As Exception
                    trans.Rollback()
                    REG.Close()
                    MessageBox.Show("Ocurrió el siguiente error: '" & ex.Message & "'.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ' Leaving here shows neither the area list nor the update panel; the form
                    ' stays as loaded.
                    Exit Sub
                End Try
                If registros = 0 Then
                    sinRegistro(int) = True
                Else
                    sinRegistro(int) = False
                End If
            Next
        Else
            ' Without a connection, neither registration nor the version check runs.
            Exit Sub
        End If
        REG.Close()

        Dim regCrear As Boolean = False

        ' A single unregistered license is enough to send the whole start-up through registration.
        For int = 0 To i - 1
            If sinRegistro(int) Then
                regCrear = True
            End If
        Next

        If regCrear Then
            ' Registration path: the form stays open with the name and area controls, and
            ' InsertaRegistro runs only when btnAceptar is confirmed.
            Call Area()
            lblVersion.Text = "UPDATE " & strCarpeta
        Else
            ' Every license is already registered, so the next step compares local and server
            ' versions.
            Call Analizador()
        End If

    End Sub

    ''' <summary>
    ''' Registers every license flagged in sinRegistro on the server. It then sets every newly
    ''' registered license to version 0 in the registry and starts a full download of the product's
    ''' files. The inserts share one transaction on REG and are committed only after all licenses
    ''' are processed.
    ''' </summary>
    Private Sub InsertaRegistro()
        Dim id As String
        Dim int As Integer
        Dim REG As SqlConnection = DbConn()
        ' A second connection is needed because the owner reader stays open on REG2 while REG runs
        ' the checks and inserts. Without MARS, a connection allows only one open reader.
        Dim REG2 As SqlConnection = DbConn()
        Dim REGCOM1 As SqlCommand
        Dim REGCOM2 As SqlCommand
        Dim trans As SqlTransaction
        Dim data As SqlDataReader = Nothing
        If Not REG Is Nothing Then
            trans = REG.BeginTransaction(IsolationLevel.ReadCommitted)
            REGCOM1 = New SqlCommand
            REGCOM2 = New SqlCommand
            REGCOM2.Connection = REG2
            REGCOM1.Connection = REG
            REGCOM1.Transaction = trans
            REGCOM1.CommandTimeout = 0

            Dim strsql As String
            For int = 0 To i - 1
                If sinRegistro(int) Then
                    ' Looks up the license owner's country and user id by joining the user and
                    ' license tables on techusu_id, filtered by the license code.
                    strsql = "SELECT pais_id,u.techusu_id as tech FROM "
                    strsql = strsql & "lanrania_com_ant.tech_usuario u, "
                    strsql = strsql & "[lanrania_com_ant].[tech_licencia] l "
                    strsql = strsql & "where u.techusu_id =l.techusu_id AND techlic_codigo=@licencia "
                    REGCOM2.CommandText = strsql
                    REGCOM2.Parameters.Clear()
                    REGCOM2.Parameters.AddWithValue("@licencia", If(licencia(int), ""))
                    Try
                        ' Each returned row leads to one check-then-insert. When no row comes
                        ' back, nothing is inserted for that license, but the registry defaults
                        ' further down are still written.
                        data = REGCOM2.ExecuteReader
                        While data.Read
                            ' Re-checked inside the transaction so that extra reader rows for the
                            ' same license add nothing. The first row inserts, and later rows see
                            ' a count of 1 and skip, leaving at most one row per license and
                            ' computer.
                            strsql = "SELECT COUNT (*) FROM launcher WHERE launch_licencia=@licencia AND launch_maquina=@maquina AND prodlaun_id=" & intproducto
                            REGCOM1.CommandText = strsql
                            REGCOM1.Parameters.Clear()
                            REGCOM1.Parameters.AddWithValue("@licencia", If(licencia(int), ""))
                            REGCOM1.Parameters.AddWithValue("@maquina", strComputerName)
                            If REGCOM1.ExecuteScalar() = 0 Then
                                ' New id is the largest launch_id plus one; for example, 41 gives
                                ' 42. On an empty table ISNULL turns the missing maximum into 0,
                                ' so the first id is 1.
                                strsql = "SELECT ISNULL(MAX(launch_id),0) + 1 FROM launcher "
                                REGCOM1.CommandText = strsql
                                Try
                                    id = REGCOM1.ExecuteScalar()
                                Catch ex As Exception
                                    trans.Rollback()
                                    REG.Close()
                                    REG2.Close()
                                    MessageBox.Show("Ocurrió el siguiente error: '" & ex.Message & "'.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                    Exit Sub
                                End Try

                                strsql = "INSERT INTO launcher"
                                strsql = strsql & "(launch_id,"
                                strsql = strsql & "prodlaun_id,"
                                strsql = strsql & "pais_id,"
                                strsql = strsql & "zonalaun_id,"
                                strsql = strsql & "techusu_id,"
                                strsql = strsql & "arealaun_id,"
                                strsql = strsql & "launch_maquina,"
                                strsql = strsql & "launch_nombre,"
                                strsql = strsql & "launch_licencia,"
                                strsql = strsql & "launch_version,"
                                strsql = strsql & "launch_estatus) "
                                strsql = strsql & "VALUES( "
                                strsql = strsql & "'" & id & "', "
                                strsql = strsql & "'" & intproducto & "', "
                                strsql = strsql & "@pais, "
                                ' Zone is fixed to 1. Version and status start at 0, so Analizador
                                ' later compares the server's version against the registry's 0.
                                strsql = strsql & "'1', "
                                strsql = strsql & "@tech, "
                                strsql = strsql & "@area, "
                                strsql = strsql & "@maquina, "
                                strsql = strsql & "@nombre, "
                                strsql = strsql & "@licencia, "
                                strsql = strsql & "'0', "
                                strsql = strsql & "'0') "
                                REGCOM1.CommandText = strsql
                                REGCOM1.Parameters.Clear()
                                ' Country and user id come from the current owner row, linking the
                                ' launcher row to the license owner.
                                REGCOM1.Parameters.AddWithValue("@pais", data.Item("pais_id"))
                                REGCOM1.Parameters.AddWithValue("@tech", data.Item("tech"))
                                ' SelectedValue holds the arealaun_id bound in Area.
                                REGCOM1.Parameters.AddWithValue("@area", If(cmbArea.SelectedValue, ""))
                                REGCOM1.Parameters.AddWithValue("@maquina", strComputerName)
                                REGCOM1.Parameters.AddWithValue("@nombre", txtUsuario.Text)
                                REGCOM1.Parameters.AddWithValue("@licencia", If(licencia(int), ""))

                                Try
                                    ' The insert runs through ExecuteScalar. The result is
                                    ' ignored, and only a thrown error is acted on.
                                    REGCOM1.ExecuteScalar()
                                Catch ex As Exception
                                    trans.Rollback()
                                    REG.Close()
                                    REG2.Close()
                                    MessageBox.Show("Ocurrió el siguiente error: '" & ex.Message & "'.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                    Exit Sub
                                End Try
                            End If
                        End While
                    Catch ex As Exception
                        If data IsNot Nothing Then data.Close()
                        REG.Close()
                        REG2.Close()
                        MessageBox.Show("Ocurrió el siguiente error: '" & ex.Message & "'.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        Exit Sub
                    End Try
                    ' The reader must be closed before REG2 runs the next license's query, because
                    ' one connection cannot hold two open readers.
                    data.Close()
                End If
            Next
            ' All inserts for all licenses become visible together here.
            trans.Commit()
            data.Close()
            REG.Close()
            REG2.Close()

            For int = 0 To i - 1
                If sinRegistro(int) Then
                    ' The registry starts at VERSION 0 and a default version name, matching the
                    ' launch_version of 0 just inserted.
                    Call SaveSetting("ANT", strNombreKeyTabla(int), "VERSION", "0")
                    Call SaveSetting("ANT", strNombreKeyTabla(int), "NOMVERSION", "BackOffice 1.1")
                End If
            Next

            ' Marks this run as a first installation so DoWork fetches every file row and the
            ' completion handler skips the status updates.
            actGeneral = True

            pbLaun.Visible = True
            lblAviso.Visible = True
            lblAviso.Text = "Descargando actualizacion..."
            ' The form stays responsive while downloading. The completion handler starts the
            ' program once bDescarga is set.
            bgwDescarga.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' For each registered license, compares the registry VERSION with the highest launch_version
    ''' on the server for this license and computer. If none is behind, it starts the program and
    ''' exits. Otherwise it switches the form to update mode, showing pending change descriptions
    ''' and the version and business name of the lagging license.
    ''' </summary>
    Private Sub Analizador()
        Dim strsql As String
        Dim int As Integer
        Dim cumplido As Boolean = True
        Dim REG As SqlConnection = DbConn()
        Dim REGCOM As SqlCommand
        Dim data As SqlDataReader = Nothing
        If Not REG Is Nothing Then
            REGCOM = New SqlCommand
            REGCOM.Connection = REG
            strsql = ""
            For int = 0 To i - 1
                If Not sinRegistro(int) Then
                    ' GetSetting returns a string that is converted to Integer on assignment. A
                    ' missing value yields "0".
                    version = GetSetting("ANT", strNombreKeyTabla(int), "VERSION", "0")
                    strsql = "SELECT  ISNULL(MAX(launch_version),0) FROM launcher "
                    strsql = strsql & " WHERE launch_licencia=@licencia"
                    strsql = strsql & " AND launch_maquina =@maquina"
                    strsql = strsql & " AND prodlaun_id=" & intproducto
                    REGCOM.CommandText = strsql
                    REGCOM.Parameters.Clear()
                    REGCOM.Parameters.AddWithValue("@licencia", If(licencia(int), ""))
                    REGCOM.Parameters.AddWithValue("@maquina", strComputerName)
                    Try
                        ' ISNULL makes the result 0 when the license has no rows.
                        versionAct(int) = CInt(REGCOM.ExecuteScalar())
                        ' Example: registry 3 and server 5 means an update is pending; registry 5
                        ' and server 5 leaves cumplido True.
                        If version < versionAct(int) Then
                            cumplido = False
                            ' Parameters are not cleared, so @licencia and @maquina from the
                            ' version query are reused here.
                            strsql = "SELECT  launch_id FROM launcher "
                            strsql = strsql & " WHERE launch_licencia=@licencia"
                            strsql = strsql & " AND launch_maquina =@maquina"
                            strsql = strsql & " AND prodlaun_id=" & intproducto
                            REGCOM.CommandText = strsql
                            Try
                                ' actual then drives the description list below, the download
                                ' query in DoWork, and the status updates after completion.
                                actual = REGCOM.ExecuteScalar()
                            Catch ex As Exception
                                REG.Close()
                                MessageBox.Show("Ocurrió un error con el servidor.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            End Try
                            ' Overwritten on each lagging license, so the last one in the loop is
                            ' the one offered and updated.
                            indiceAct = int
                        End If
                    Catch ex As Exception
                        REG.Close()
                        MessageBox.Show("Ocurrió un error con el servidor.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    End Try
                End If
            Next
            ' Every registered license is up to date, so the program starts without showing the
            ' form's update controls.
            If cumplido Then
                'Abre la ruta
                Try
                    ' ProgramFilesX86 is tried first regardless of x86. Process.Start throws when
                    ' the file is not found, which moves on to the ProgramFiles path.
                    Process.Start(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
                Catch ex As Exception
                    Try
                        Process.Start(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
                    Catch ex2 As Exception
                        MessageBox.Show("El sistema no puede iniciar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    End Try
                End Try

                'Cerramos el sistema
                Application.Exit()
            Else
                ' Switches the form from registration mode to update mode.
                lblUsuario.Visible = False
                txtUsuario.Visible = False
                lblArea.Visible = False
                cmbArea.Visible = False
                btnAceptar.Visible = False
                lblFavor.Visible = False

                ' Lists up to five pending change descriptions for row actual. Status 0 marks
                ' items not yet applied, and the completion handler sets them to 1.
                strsql = "SELECT top 5 laundes_descripcion FROM launcher_descarga WHERE laundes_estatus=0 AND launch_id =" & actual
                REGCOM.CommandText = strsql
                Try
                    data = REGCOM.ExecuteReader
                    While data.Read
                        ' Descriptions are appended, so any existing label text stays first and
                        ' each description goes on its own line.
                        lblInformacion.Text = lblInformacion.Text & " " & data.Item("laundes_descripcion") & vbNewLine
                    End While
                Catch ex As Exception
                    If data IsNot Nothing Then data.Close()
                    REG.Close()
                    MessageBox.Show("Ocurrió un error con el servidor. " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End Try

                btnAct.Visible = True
                btnTarde.Visible = True
                lblAviso.Visible = True
                pbLaun.Visible = True

                ' When NOMVERSION is missing, the default is the folder name followed by 1.1.
                lblVersionT.Text = GetSetting("ANT", strNombreKeyTabla(indiceAct), "NOMVERSION", strCarpeta & " 1.1")
                lblRazonSocial.Text = razonSocial(indiceAct)

            End If
            REG.Close()
        End If

    End Sub

    ''' <summary>
    ''' Saves the registration after confirmation. The user name and an area are both required
    ''' before InsertaRegistro runs.
    ''' </summary>
    Private Sub btnAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAceptar.Click
        ' Clicks are ignored while a download is running, which also prevents a second
        ' registration from starting the worker again.
        If bgwDescarga.IsBusy Then Exit Sub
        If MessageBox.Show("Desea guardar la información?", "GUARDAR", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            If Len(txtUsuario.Text) = 0 Then
                MessageBox.Show("Falta especificar el nombre del usuario.", "FALTA INFORMACION", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                txtUsuario.Focus()
                Exit Sub
            End If
            If Len(cmbArea.Text) = 0 Then
                MessageBox.Show("Falta especificar el área de trabajo.", "FALTA INFORMACION", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                cmbArea.Focus()
                Exit Sub
            End If
            Call InsertaRegistro()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. For each download row it requests the URL and ensures the UPDATE
    ''' folder exists. It backs up the file about to be replaced, saves the zip archive to UPDATE,
    ''' extracts it over the installation, and deletes the archive. Any early exit leaves bDescarga
    ''' False.
    ''' </summary>
    Private Sub bgwDescarga_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwDescarga.DoWork
        Dim REG As SqlConnection = DbConn()
        If Not REG Is Nothing Then
            Dim REGCOM As New SqlCommand
            REGCOM.Connection = REG
            Dim data As SqlDataReader
            Dim strsql As String = ""

            ' actGeneral selects every row keyed by the product id. Otherwise only the pending
            ' rows of launcher row actual are fetched.
            If actGeneral Then
                strsql = "SELECT * FROM launcher_descarga WHERE launch_id=" & intproducto
            Else
                strsql = "SELECT * FROM launcher_descarga WHERE laundes_estatus=0 AND launch_id=" & actual
            End If

            REGCOM.CommandText = strsql

            data = REGCOM.ExecuteReader
            While data.Read
                ' Invoke marshals to the UI thread; the bar restarts at 0 for each file.
                pbLaun.Invoke(Sub() pbLaun.Value = 0)

                Dim myResponse As System.Net.HttpWebResponse
                Dim myWebRequest As System.Net.HttpWebRequest
                Try
                    myWebRequest = System.Net.WebRequest.Create(data.Item("laundes_url"))
                    ' The request authenticates as the logged-in user if the server asks for
                    ' credentials.
                    myWebRequest.Credentials = System.Net.CredentialCache.DefaultCredentials
                    myResponse = myWebRequest.GetResponse()
                Catch ex As Exception
                    ' On failure the update button is disabled and focus moves to btnTarde,
                    ' leaving "later" as the only way to start the program.
                    btnAct.Enabled = False
                    btnTarde.Select()
                    btnTarde.Focus()
                    MessageBox.Show("An Error occurred While downloading file. Possible causes:" & vbNewLine & _
                     "1) File doesn't exist" & vbNewLine & _
                     "2) Remote server error", _
                     "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    REG.Close()
                    Exit Sub
                End Try

                If x86 Then
                    ' The UPDATE folder holds both the backups and the downloaded archive.
                    If Not System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\") Then
                        Try
                            System.IO.Directory.CreateDirectory(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\")
                            Dim infoReader As System.IO.DirectoryInfo
                            infoReader = New System.IO.DirectoryInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\")
                            Dim FSC As System.Security.AccessControl.DirectorySecurity = infoReader.GetAccessControl()

                            Try
                                FSC.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule("Todos", System.Security.AccessControl.FileSystemRights.ReadAndExecute, System.Security.AccessControl.AccessControlType.Allow))
                            Catch ex As Exception
                                FSC.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule("Everyone", System.Security.AccessControl.FileSystemRights.ReadAndExecute, System.Security.AccessControl.AccessControlType.Allow))
                            End Try
                            ' The read-and-execute rule is written back to the new UPDATE folder's
                            ' access list here.
                            infoReader.SetAccessControl(FSC)
                        Catch ex As Exception
                            ' Leaving here keeps bDescarga False, so the completion handler does
                            ' nothing and the form stays open.
                            REG.Close()
                            MessageBox.Show("Ocurrio el siguiente Error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            lblInformacion.Text = "Intente descargar la actualización más tarde."
                            btnAct.Enabled = False
                            btnTarde.Select()
                            btnTarde.Focus()
                            Exit Sub
                        End Try
                    End If
                Else
                    If Not System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\") Then
                        Try
                            System.IO.Directory.CreateDirectory(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\")
                            Dim infoReader As System.IO.DirectoryInfo
                            infoReader = New System.IO.DirectoryInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\")
                            Dim FSC As System.Security.AccessControl.DirectorySecurity = infoReader.GetAccessControl()
                            Try
                                FSC.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule("Todos", System.Security.AccessControl.FileSystemRights.ReadAndExecute, System.Security.AccessControl.AccessControlType.Allow))
                            Catch ex As Exception
                                FSC.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule("Everyone", System.Security.AccessControl.FileSystemRights.ReadAndExecute, System.Security.AccessControl.AccessControlType.Allow))
                            End Try
                            infoReader.SetAccessControl(FSC)
                        Catch ex As Exception
                            REG.Close()
                            MessageBox.Show("Ocurrio el siguiente Error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            lblInformacion.Text = "Intente descargar la actualización más tarde."
                            btnAct.Enabled = False
                            btnTarde.Select()
                            btnTarde.Focus()
                            Exit Sub
                        End Try
                    End If
                End If

                ' Before extraction overwrites anything, an existing file with the row's name is
                ' copied to UPDATE. Exe files come from the install root, xml files from
                ' Reportes\Formatos, and rpt files from Reportes plus laundes_directorio.
                ' Overwrite True replaces older backups.
                If data.Item("laundes_ext") = "exe" Then
                    If x86 Then
                        If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & data.Item("laundes_nombre")) Then
                            My.Computer.FileSystem.CopyFile(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & data.Item("laundes_nombre"), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_nombre"), True)
                        End If
                    Else
                        If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & data.Item("laundes_nombre")) Then
                            My.Computer.FileSystem.CopyFile(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & data.Item("laundes_nombre"), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_nombre"), True)
                        End If
                    End If
                ElseIf data.Item("laundes_ext") = "xml" Then
                    If x86 Then
                        If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\Formatos\" & data.Item("laundes_nombre")) Then
                            My.Computer.FileSystem.CopyFile(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\Formatos\" & data.Item("laundes_nombre"), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_nombre"), True)
                        End If
                    Else
                        If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\Formatos\" & data.Item("laundes_nombre")) Then
                            My.Computer.FileSystem.CopyFile(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\Formatos\" & data.Item("laundes_nombre"), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_nombre"), True)
                        End If
                    End If
                ElseIf data.Item("laundes_ext") = "rpt" Then
                    If x86 Then
                        ' laundes_directorio is concatenated without a separator, so it has to
                        ' carry its own trailing backslash for the path to be well formed.
                        If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\" & data.Item("laundes_directorio") & data.Item("laundes_nombre")) Then
                            My.Computer.FileSystem.CopyFile(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\" & data.Item("laundes_directorio") & data.Item("laundes_nombre"), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_nombre"), True)
                        End If
                    Else
                        If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\" & data.Item("laundes_directorio") & data.Item("laundes_nombre")) Then
                            My.Computer.FileSystem.CopyFile(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\" & data.Item("laundes_directorio") & data.Item("laundes_nombre"), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_nombre"), True)
                        End If
                    End If
                End If

                'Prepara el archivo zip y carga el stream de datos
                Dim iStream As System.IO.FileStream = Nothing
                Try
                    Dim iFileSize As Long = myResponse.ContentLength
                    ' The archive is saved as UPDATE\laundes_archivo. FileMode.Create truncates a
                    ' leftover file of the same name.
                    iStream = New System.IO.FileStream(System.Environment.GetFolderPath(If(x86, System.Environment.SpecialFolder.ProgramFilesX86, System.Environment.SpecialFolder.ProgramFiles)) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_archivo"), System.IO.FileMode.Create)
                    Dim iRead As Long = 0
                    Dim iBytes As Integer
                    ' Measures read and write time for the speed estimate inside the loop.
                    Dim iTimer As New Stopwatch()
                    'Te dice, cada cuanto se actualiza el progressbar.
                    Dim vel As Double = -1
                    ' Counts 4 KB blocks since the last speed estimate.
                    Dim bloquesDescargados As Integer = 0
                    ' Reads 4096 bytes at a time and sets the bar to iRead * 100 / ContentLength.
                    ' For example, 8192 of 40960 bytes gives 20. The percentage is computed before
                    ' the end-of-stream check, so the last pass shows the full total.
                    While True
                        'Se salta si se ha cancelado el bgw
                        If bgwDescarga.CancellationPending Then
                            Exit While
                        End If
                        'Iniciar contador de tiempo
                        iTimer.Start()
                        'Crear un arreglo a de 4kb para procesar la transferencia.
                        Dim iInBuff() As Byte = New Byte(4095) {}
                        'Crear un arreglo de bytes para recuperar los de internet.
                        iBytes = myResponse.GetResponseStream().Read(iInBuff, 0, iInBuff.Length)
                        'Calcular el tamaño del archivo.
                        iRead += iBytes
                        'Calcular porcentaje / barra de progreso / reporte de progreso.
                        Dim intpercent As Short = (iRead * 100) / iFileSize
                        'establecer el progreso del progressbar.
                        pbLaun.Invoke(Sub() pbLaun.Value = intpercent)
                        'Escribir en el disco.
                        If iBytes = 0 Then
                            ' Read returns 0 only at the end of the stream.
                            Exit While
                        End If
                        ' Only iBytes are written, since a read may return fewer than 4096 bytes.
                        iStream.Write(iInBuff, 0, iBytes)
                        'Detener el timer.
                        iTimer.Stop()
                        ' The timer runs only across the read and the write and is reset every
                        ' five blocks. The estimate is therefore 4096 * 5 bytes over the measured
                        ' seconds; for example, 0.25 s gives 81920 bytes per second. Under 1 ms
                        ' the Double division yields Infinity rather than an error.
                        bloquesDescargados += 1
                        'Si se han escrito 5 bloques.
                        If bloquesDescargados >= 5 Then
                            'Establecer velocidad
                            vel = iInBuff.Length * 5 / (iTimer.ElapsedMilliseconds / 1000)
                            'Resetear el timer
                            iTimer.Reset()
                            'Reiniciar el contador.
                            bloquesDescargados = 0
                        End If
                    End While
                    ' After a cancellation the partial archive stays on disk and is still opened
                    ' for extraction below.
                    myResponse.GetResponseStream().Close()
                    iStream.Close()
                Catch ex As Exception
                    ' Closes the response and the partial file before leaving, with bDescarga
                    ' still False.
                    myResponse.Close()
                    If iStream IsNot Nothing Then iStream.Close()
                    btnAct.Enabled = False
                    btnTarde.Select()
                    btnTarde.Focus()
                    MessageBox.Show(ex.Message)
                    REG.Close()
                    Exit Sub
                End Try

                ' The same archive name is used to reopen it for extraction and to delete it
                ' afterwards.
                Dim strFileName As String = data.Item("laundes_archivo")
                'Se crea una variable inputstream.
                Dim s As New ZipInputStream(File.OpenRead(System.Environment.GetFolderPath(If(x86, System.Environment.SpecialFolder.ProgramFilesX86, System.Environment.SpecialFolder.ProgramFiles)) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & strFileName))
                ' Walks every entry until GetNextEntry returns Nothing.
                While True
                    'Asigna una entrada al zip stream
                    Dim theEntry As ZipEntry = s.GetNextEntry()
                    If theEntry Is Nothing Then
                        Exit While
                    End If
                    ' Path.GetFileName drops any folders inside the entry name, so all entries
                    ' land flat in one target folder. The row's extension chooses that folder, not
                    ' the entry's own name.
                    Dim fileName As String
                    'Define el nombre del archivo.
                    If data.Item("laundes_ext") = "exe" Then
                        If x86 Then
                            fileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & Path.GetFileName(theEntry.Name)
                            ' Only exe rows set nombreVersion, which the completion handler later
                            ' saves as NOMVERSION.
                            nombreVersion = data.Item("laundes_version_prod")
                        Else
                            fileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & Path.GetFileName(theEntry.Name)
                            nombreVersion = data.Item("laundes_version_prod")
                        End If
                    ElseIf data.Item("laundes_ext") = "xml" Then
                        If x86 Then
                            fileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\Formatos\" & Path.GetFileName(theEntry.Name)
                        Else
                            fileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\Formatos\" & Path.GetFileName(theEntry.Name)
                        End If
                    ElseIf data.Item("laundes_ext") = "rpt" Then
                        If x86 Then
                            fileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\" & data.Item("laundes_directorio") & Path.GetFileName(theEntry.Name)
                        Else
                            fileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\Reportes\" & data.Item("laundes_directorio") & Path.GetFileName(theEntry.Name)
                        End If
                    Else
                        ' Any other extension is extracted into the install root.
                        If x86 Then
                            fileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & Path.GetFileName(theEntry.Name)
                        Else
                            fileName = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & Path.GetFileName(theEntry.Name)
                        End If
                    End If

                    ' Checked before each entry is written. For example, "Programa.exe" gives
                    ' InStr 9, so Mid takes the first 8 characters, "Programa". GetProcessesByName
                    ' expects the name without its extension.
                    If data.Item("laundes_ext") = "exe" Then
                        Dim localbyName() As Process
                        'Revisar si el proceso se esta ejecutando.
                        localbyName = Process.GetProcessesByName(Mid(strEjecutable, 1, InStr(strEjecutable, ".exe") - 1))
                        'Si es mayor de 0.
                        If localbyName.Length > 0 Then
                            MessageBox.Show(Mid(strEjecutable, 1, InStr(strEjecutable, ".exe") - 1) & " esta ejecutándose. Deberá cerrarse para poder actualizar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            lblInformacion.Text = "Deberá cerrar " & Mid(strEjecutable, 1, InStr(strEjecutable, ".exe") - 1) & vbNewLine & " para poder Actualizar ."
                            btnAct.Enabled = False
                            btnTarde.Select()
                            btnTarde.Focus()
                            ' Files from earlier entries that were already extracted stay in
                            ' place.
                            s.Close()
                            REG.Close()
                            Exit Sub
                        End If
                    End If

                    Dim streamWriter As FileStream
                    ' If the target folder is missing, it is created and the file creation is
                    ' retried. This matters for rpt subfolders.
                    Try
                        'Crea un zip raw arhivo al disco de destino.
                        streamWriter = File.Create(fileName)
                    Catch ex1 As DirectoryNotFoundException
                        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
                        streamWriter = File.Create(fileName)
                    End Try
                    Dim size As Integer
                    ' New Byte(2048) holds 2049 bytes, because the bound is the highest index.
                    Dim buffer() As Byte = New Byte(2048) {}
                    Do
                        size = s.Read(buffer, 0, buffer.Length)
                        If size > 0 Then
                            streamWriter.Write(buffer, 0, size)
                        Else
                            Exit Do
                        End If
                        ' A cancellation stops copying and leaves the current file truncated.
                        If bgwDescarga.CancellationPending Then
                            Exit Do
                        End If
                    Loop
                    streamWriter.Close()
                End While
                ' The archive is closed first so its handle does not block the deletion.
                s.Close()
                If x86 Then
                    File.Delete(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_archivo"))
                Else
                    File.Delete(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\UPDATE\" & data.Item("laundes_archivo"))
                End If
            End While
            ' Reached only after every row has been processed, which is what allows the completion
            ' handler to continue.
            bDescarga = True
            data.Close()
            REG.Close()
        End If
    End Sub

    ''' <summary>
    ''' Raised on the UI thread after DoWork ends. It handles three cases: an update that finished,
    ''' a first installation that finished, or an early exit, which does nothing.
    ''' </summary>
    Private Sub bgwDescarga_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwDescarga.RunWorkerCompleted
        If bDescarga And actGeneral = False Then
            ' The local version becomes the server maximum found in Analizador, so the next start
            ' sees this license as current.
            Call SaveSetting("ANT", strNombreKeyTabla(indiceAct), "VERSION", versionAct(indiceAct))
            ' Set only when an exe row was extracted; otherwise the previous version name is kept.
            If Len(nombreVersion) > 0 Then
                Call SaveSetting("ANT", strNombreKeyTabla(indiceAct), "NOMVERSION", nombreVersion)
            End If
            Dim REG As SqlConnection = DbConn()
            If Not REG Is Nothing Then
                Dim trans As SqlTransaction
                ' Both status changes share one transaction, so either both are marked or neither
                ' is.
                trans = REG.BeginTransaction(IsolationLevel.ReadCommitted)
                Dim REGCOM As New SqlCommand
                REGCOM.Connection = REG
                REGCOM.Transaction = trans
                REGCOM.CommandTimeout = 0
                Dim strsql As String
                ' Marks every download row of actual as applied, including any beyond the five
                ' listed.
                strsql = "UPDATE launcher_descarga SET laundes_estatus=1 WHERE launch_id =" & actual
                REGCOM.CommandText = strsql
                Try
                    REGCOM.ExecuteScalar()
                Catch ex As Exception
                    trans.Rollback()
                    REG.Close()
                    MessageBox.Show("Ocurrió el siguiente error '" & ex.Message & "'.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Exit Sub
                End Try
                ' Marks the launcher row itself as updated.
                strsql = "UPDATE launcher SET launch_estatus=1 WHERE launch_id =" & actual
                REGCOM.CommandText = strsql
                Try
                    REGCOM.ExecuteScalar()
                Catch ex As Exception
                    trans.Rollback()
                    REG.Close()
                    MessageBox.Show("Ocurrió el siguiente error: '" & ex.Message & "'.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Exit Sub
                End Try
                trans.Commit()
                REG.Close()
            End If

            'Abre la ruta
            Try
                ' Same two-root start as in Analizador, after which the launcher exits.
                Process.Start(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
            Catch ex As Exception
                Try
                    Process.Start(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
                Catch ex2 As Exception
                    MessageBox.Show("El sistema no puede iniciar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End Try
            End Try

            'Cerramos el sistema
            Application.Exit()

        Else
            ' Registration run: no version bookkeeping happens here, because InsertaRegistro
            ' already saved VERSION 0.
            If bDescarga Then
                'Abre la ruta
                Try
                    Process.Start(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
                Catch ex As Exception
                    Try
                        Process.Start(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
                    Catch ex2 As Exception
                        MessageBox.Show("El sistema no puede iniciar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    End Try
                End Try

                'Cerramos el sistema
                Application.Exit()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Retries or starts the update. The guard is needed because RunWorkerAsync throws
    ''' InvalidOperationException while the worker is busy.
    ''' </summary>
    Private Sub btnAct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAct.Click
        If bgwDescarga.IsBusy Then Exit Sub
        lblAviso.Text = "Descargando actualizacion..."
        bgwDescarga.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Starts the installed program without updating. The registry VERSION stays unchanged, so
    ''' Analizador offers the update again on the next start.
    ''' </summary>
    Private Sub btnTarde_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTarde.Click


        Try
            Process.Start(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
        Catch ex As Exception
            Try
                Process.Start(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\" & strCarpeta & "\" & strEjecutable)
            Catch ex2 As Exception
                MessageBox.Show("El sistema no puede iniciar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        End Try

        'Cerramos el sistema
        Application.Exit()
    End Sub

End Class
