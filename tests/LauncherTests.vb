' The launcher's window: one test for each of its tasks, then the rules and error paths they rest on.
Public Class LauncherTests

    Function Setting(key As String) As String
        Return GetSetting("ANT", strProducto & "LIC1", key, "")
    End Function

    <Fact>
    Sub WithoutActivationTheLauncherAsksForItAndExits()
        Using l As New Launcher(activation:=Nothing, database:=False)
            l.Start()
            Assert.True(l.Exited())
            Assert.Equal({"Es necesario activar el sistema ANT BackOffice."}, l.Messages)
        End Using
    End Sub

    <Fact>
    Sub WithoutInstallFolderTheLauncherNamesItAndExits()
        Using l As New Launcher(database:=False)
            Directory.Delete(Launcher.InstallRoot, True)
            l.Start()
            Assert.True(l.Exited())
            Assert.Equal({"El sitema no encontró la ruta: VELVERO Technology Company\ANT BackOffice\"}, l.Messages)
        End Using
    End Sub

    <Fact>
    Sub TheSecondInstallFolderIsUsedWhenTheFirstIsMissing()
        Using l As New Launcher(database:=False)
            Directory.Move(Launcher.Install, Launcher.InstallRoot & "ANT BackOffice")
            l.Start()
            Assert.True(l.Exited())
            Assert.True(l.Started(Launcher.InstallRoot & "ANT BackOffice/"))
        End Using
    End Sub

    <Fact>
    Sub AnUnregisteredLicenceShowsTheRegistrationScreen()
        Using l As New Launcher("EMPRESA UNO:LIC1@EMPRESA DOS:LIC2")
            l.Sql("INSERT INTO area_launcher (arealaun_id, arealaun_nombre) VALUES (@p0, @p1)", 1, "VENTAS")
            l.Sql("INSERT INTO area_launcher (arealaun_id, arealaun_nombre) VALUES (@p0, @p1)", 2, "ALMACEN")
            l.Registered(0)
            l.Start()
            Assert.Equal({"VENTAS", "ALMACEN"}, l.Ui(Function() l.Form.cmbArea.Items.Cast(Of DataRowView)().Select(Function(r) CStr(r("arealaun_nombre"))).ToArray()))
            Assert.Equal("UPDATE ANT BOF", l.Ui(Function() l.Form.lblVersion.Text))
            Assert.Empty(l.Messages)
        End Using
    End Sub

    <Fact>
    Sub RegisteringInsertsTheMachineAndStartsTheMainProgram()
        Using l As New Launcher()
            l.Sql("INSERT INTO area_launcher (arealaun_id, arealaun_nombre) VALUES (@p0, @p1)", 1, "VENTAS")
            l.Sql("INSERT INTO area_launcher (arealaun_id, arealaun_nombre) VALUES (@p0, @p1)", 2, "ALMACEN")
            l.Sql("INSERT INTO lanrania_com_ant.tech_usuario (techusu_id, pais_id) VALUES (@p0, @p1)", 7, 52)
            l.Sql("INSERT INTO lanrania_com_ant.tech_licencia (techlic_codigo, techusu_id) VALUES (@p0, @p1)", "LIC1", 7)
            l.Start()
            l.Ui(Sub()
                     l.Form.txtUsuario.Text = "JUAN"
                     l.Form.cmbArea.SelectedIndex = 1
                     l.Form.btnAceptar.PerformClick()
                 End Sub)
            Assert.True(l.Exited())
            Assert.Equal({"Desea guardar la información?"}, l.Messages)
            Assert.Equal({New Object() {1, 1, 52, 1, 7, 2, Environment.MachineName, "JUAN", "LIC1", 0, 0}}, l.Sql("SELECT * FROM launcher"))
            Assert.Equal("0", Setting("VERSION"))
            Assert.Equal("BackOffice 1.1", Setting("NOMVERSION"))
            Assert.True(l.Started())
        End Using
    End Sub

    <Fact>
    Sub RegisteringWithoutANameInsertsNothing()
        Using l As New Launcher()
            l.Sql("INSERT INTO area_launcher (arealaun_id, arealaun_nombre) VALUES (@p0, @p1)", 1, "VENTAS")
            l.Start()
            l.Ui(Sub() l.Form.btnAceptar.PerformClick())
            Assert.Equal({"Desea guardar la información?", "Falta especificar el nombre del usuario."}, l.Messages)
            Assert.Empty(l.Sql("SELECT * FROM launcher"))
        End Using
    End Sub

    <Fact>
    Sub AnUpToDateMachineStartsTheMainProgram()
        Using l As New Launcher()
            l.Registered(0)
            l.Start()
            Assert.True(l.Exited())
            Assert.True(l.Started())
            Assert.Empty(l.Messages)
        End Using
    End Sub

    <Fact>
    Sub AnOutdatedMachineShowsTheUpdateScreen()
        Using l As New Launcher()
            l.Registered(2)
            For n = 1 To 6
                l.Pending("Cambio " & n, "http://127.0.0.1/upd.zip")
            Next
            l.Start()
            Assert.Equal(String.Join("", Enumerable.Range(1, 5).Select(Function(n) " Cambio " & n & vbNewLine)), l.Ui(Function() l.Form.lblInformacion.Text))
            Assert.Equal({True, True, False, False, False}, l.Ui(Function() New Boolean() {l.Form.btnAct.Visible, l.Form.btnTarde.Visible, l.Form.txtUsuario.Visible, l.Form.cmbArea.Visible, l.Form.btnAceptar.Visible}))
            Assert.Equal("BackOffice 1.1", l.Ui(Function() l.Form.lblVersionT.Text))
            Assert.Equal("EMPRESA UNO", l.Ui(Function() l.Form.lblRazonSocial.Text))
        End Using
    End Sub

    <Fact>
    Sub UpdatingInstallsTheFilesAndRecordsTheVersion()
        Using l As New Launcher()
            l.Registered(2)
            Directory.CreateDirectory(Launcher.Install & "UPDATE")
            Directory.CreateDirectory(Launcher.Install & "Reportes/Ventas")
            File.WriteAllText(Launcher.Install & "Reportes/Ventas/ventas.rpt", "1")
            Dim program = File.ReadAllBytes(Launcher.Install & strEjecutable)
            ' Over 21 MB, read in many parts under the progress bar.
            Dim big(22000000) As Byte
            Call New Random(1).NextBytes(big)
            l.Pending("Programa", l.Serve(strEjecutable, program, "LEEME.txt", "version 2", "datos.bin", big))
            l.Pending("Reportes", l.Serve("ventas.rpt", "2"), "rep.zip", "ventas.rpt", "rpt", "Ventas\")
            l.Start()
            ' A second click while the download runs does nothing.
            l.Ui(Sub()
                     l.Form.btnAct.PerformClick()
                     l.Form.btnAct.PerformClick()
                 End Sub)
            Assert.True(l.Exited())
            Assert.Empty(l.Messages)
            Assert.Equal("version 2", File.ReadAllText(Launcher.Install & "LEEME.txt"))
            Assert.True(big.SequenceEqual(File.ReadAllBytes(Launcher.Install & "datos.bin")))
            Assert.Equal("2", File.ReadAllText(Launcher.Install & "Reportes/Ventas/ventas.rpt"))
            Assert.Equal(program, File.ReadAllBytes(Launcher.Install & "UPDATE/" & strEjecutable))
            Assert.Equal("1", File.ReadAllText(Launcher.Install & "UPDATE/ventas.rpt"))
            Assert.False(File.Exists(Launcher.Install & "UPDATE/upd.zip"))
            Assert.Equal("2", Setting("VERSION"))
            Assert.Equal("BackOffice 2.0", Setting("NOMVERSION"))
            Assert.Equal({New Object() {1, 1, 1}}, l.Sql("SELECT MIN(d.laundes_estatus), MAX(d.laundes_estatus), MIN(l.launch_estatus) FROM launcher_descarga d, launcher l"))
            Assert.True(l.Started())
        End Using
    End Sub

    <Fact>
    Sub AFailedDownloadDisablesTheUpdate()
        Using l As New Launcher()
            l.Registered(2)
            Directory.CreateDirectory(Launcher.Install & "UPDATE")
            l.Pending("Programa", "http://127.0.0.1:" & Launcher.FreePort() & "/upd.zip")
            l.Start()
            l.Ui(Sub() l.Form.btnAct.PerformClick())
            Assert.StartsWith("An Error occurred While downloading file.", l.WaitMessages(1).Single())
            Assert.False(l.Ui(Function() l.Form.btnAct.Enabled))
            Assert.Equal("0", Setting("VERSION"))
        End Using
    End Sub

    <Fact>
    Sub ADownloadCutShortInstallsNothing()
        Using l As New Launcher()
            l.Registered(2)
            Directory.CreateDirectory(Launcher.Install & "UPDATE")
            Dim part(100000) As Byte
            Call New Random(1).NextBytes(part)
            l.Cut = True
            l.Pending("Programa", l.Serve("LEEME.txt", "version 2", "datos.bin", part))
            l.Start()
            l.Ui(Sub() l.Form.btnAct.PerformClick())
            Assert.Single(l.WaitMessages(1))
            Assert.True(l.Idle())
            Assert.False(l.Ui(Function() l.Form.btnAct.Enabled))
            Assert.False(File.Exists(Launcher.Install & "LEEME.txt"))
            Assert.Equal("0", Setting("VERSION"))
        End Using
    End Sub

    <Fact>
    Sub LaterStartsTheMainProgramWithoutUpdating()
        Using l As New Launcher()
            l.Registered(2)
            l.Pending("Programa", "http://127.0.0.1/upd.zip")
            l.Start()
            l.Ui(Sub() l.Form.btnTarde.PerformClick())
            Assert.True(l.Exited())
            Assert.True(l.Started())
            Assert.Equal("0", Setting("VERSION"))
        End Using
    End Sub

    <Fact>
    Sub AnUnreachableDatabaseStartsTheMainProgram()
        Using l As New Launcher(database:=False)
            l.Start()
            Assert.True(l.Exited())
            Assert.True(l.Started())
            Assert.Empty(l.Messages)
        End Using
    End Sub
End Class
