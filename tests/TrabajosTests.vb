''' <summary>One test per job of the program, through the window and the table classes as the program joins them.</summary>
Public Class TrabajosTests
    Inherits Prueba

    ''' <summary>
    ''' The day's short date follows; both pickers start on Today, so the single-day reports below
    ''' carry that title.
    ''' </summary>
    Private Const Titulo As String = "VENTAS ULTIMO ITEM AL "
    Private Const Empresa As String = "CENTRO CONSTRUCTOR RALVELIO"
    Private Const Cabecera As String = "CODIGO" & vbTab & "PRODUCTO" & vbTab & "STOCK"

    <Fact>
    Public Sub Inicio_ListaSucursalesSinVCYSeleccionaLaGuardada()
        ' The padded name is expected back trimmed.
        Sucursal("S01", "  Norte  ")
        ' A branch coded VC is expected to be left out of the list.
        Sucursal("VC", "Venta Central")
        Sucursal("S02", "Sur")
        ' The setting stores the code, not the name, and the window selects the matching branch on
        ' start.
        SaveSetting("InfoSucursal", "Sucursal", "Codigo", "S02")

        Dim oSesion As New Sesion(
            Sub(f)
                Dim cmb As ComboBox = Control(Of ComboBox)(f, "cmbSucursales")
                Assert.Equal({"Norte", "Sur"}, cmb.Items.Cast(Of String))
                Assert.Equal("Sur", cmb.Text)
                Assert.Equal(Today, Control(Of DateTimePicker)(f, "dPDesde").Value)
                Assert.Equal(Today, Control(Of DateTimePicker)(f, "dPHasta").Value)
            End Sub)
    End Sub

    <Fact>
    Public Sub ElegirSucursal_GuardaSuCodigoParaElProximoInicio()
        Sucursal("S01", "Norte")
        Sucursal("S02", "O'Higgins")

        ' Changing the selection alone, without generating a report, stores the code.
        Dim oEleccion As New Sesion(Sub(f) Control(Of ComboBox)(f, "cmbSucursales").SelectedIndex = 1)

        Assert.Equal("S02", GetSetting("InfoSucursal", "Sucursal", "Codigo"))
        ' A second Sesion opens a fresh window, which reads S02 back; the single quote in the name
        ' must come through intact.
        Dim oInicio As New Sesion(Sub(f) Assert.Equal("O'Higgins", Control(Of ComboBox)(f, "cmbSucursales").Text))
    End Sub

    <Fact>
    Public Sub InformeDeUnaSucursal_EscribeSusProductosSinStock()
        Sucursal("S01", "Norte")
        ' Ten in the morning of Today lies within the default single-day range.
        Venta("S01", "P1", "Martillo", Today.AddHours(10))

        Dim oSesion As New Sesion(
            Sub(f)
                Control(Of ComboBox)(f, "cmbSucursales").SelectedIndex = 0
                Control(Of Button)(f, "btnGenerar").PerformClick()
            End Sub)

        ' With one branch the sheet is named Hoja1. The lines are title, company, branch and
        ' header, then one line per product.
        Assert.Equal(Lineas("[Hoja1]", Titulo & Today.ToShortDateString, Empresa, "SUCURSAL: Norte", Cabecera,
                            "P1" & vbTab & "Martillo" & vbTab & "0"), oSesion.Salida)
        Assert.Equal({"Informe Terminado"}, oSesion.Mensajes)
    End Sub

    <Fact>
    Public Sub InformeDeTodas_UnaHojaPorSucursalEnSuOrden()
        Sucursal("S01", "Norte")
        Sucursal("S02", "Sur")
        Venta("S01", "P1", "Martillo", Today)
        Venta("S02", "P2", "Clavo", Today)

        Dim oSesion As New Sesion(
            Sub(f)
                ' With CBTodas checked, each branch gets a sheet named after it, in the order the
                ' branches were registered.
                Control(Of CheckBox)(f, "CBTodas").Checked = True
                Control(Of Button)(f, "btnGenerar").PerformClick()
            End Sub)

        Dim sDia As String = Titulo & Today.ToShortDateString
        Assert.Equal(Lineas("[Norte]", sDia, Empresa, "SUCURSAL: Norte", Cabecera, "P1" & vbTab & "Martillo" & vbTab & "0",
                            "[Sur]", sDia, Empresa, "SUCURSAL: Sur", Cabecera, "P2" & vbTab & "Clavo" & vbTab & "0"), oSesion.Salida)
        Assert.Equal({"Informe Terminado"}, oSesion.Mensajes)
    End Sub

    <Fact>
    Public Sub FechaInicialPosteriorALaFinal_AvisaYNoHaceInforme()
        Sucursal("S01", "Norte")
        Venta("S01", "P1", "Martillo", Today)

        Dim oSesion As New Sesion(
            Sub(f)
                Control(Of ComboBox)(f, "cmbSucursales").SelectedIndex = 0
                ' The start moves to one day after the end, which stays on Today.
                Control(Of DateTimePicker)(f, "dPDesde").Value = Today.AddDays(1)
                Control(Of Button)(f, "btnGenerar").PerformClick()
            End Sub)

        Dim sAviso As String = "El valor de la fecha Final debe ser igual o mayor al de la Fecha Inicial"
        ' The warning is expected twice here, and no line is written.
        Assert.Equal({sAviso, sAviso}, oSesion.Mensajes)
        Assert.Equal("", oSesion.Salida)
    End Sub

    <Fact>
    Public Sub TablaDeSucursales_AgregaGuardaYEliminaEnLaBaseYEnDatos()
        Sucursal("S01", "Norte")
        Dim oTabla As New clsTablaTABSU
        Dim oResultados As New List(Of Object)

        Dim oSesion As New Sesion(
            Sub()
                oTabla.RecargaDatosTabla()
                oTabla.NuevoRegistro()
                oTabla.KOSU = "S09"
                oTabla.NOKOSU = "Nueva"
                oTabla.IVADIFSU = 2.5
                oResultados.Add(oTabla.Agregar())
                ' Reading back IVADIFSU = 2.5 checks that the decimal reached the server along
                ' with the name.
                oResultados.Add(Sql("SELECT NOKOSU FROM TABSU WHERE KOSU = 'S09' AND IVADIFSU = 2.5"))
                oTabla.NOKOSU = "Cambiada"
                oResultados.Add(oTabla.Guardar())
                oResultados.Add(Sql("SELECT NOKOSU FROM TABSU WHERE KOSU = 'S09'"))
                ' The change must show both on the server and in the row Datos holds.
                oResultados.Add(oTabla.Datos.Select("KOSU = 'S09'").Single()("NOKOSU"))
                oResultados.Add(oTabla.Eliminar())
                oResultados.Add(Sql("SELECT COUNT(*) FROM TABSU"))
                oResultados.Add(oTabla.Count)
                ' What the server refuses (a code or name longer than its column) is not done in Datos either.
                oTabla.NuevoRegistro()
                ' The refused code leaves Count at 1.
                oTabla.KOSU = New String("X"c, 60)
                oResultados.Add(oTabla.Agregar())
                oResultados.Add(oTabla.Count)
                oTabla.MoveFirst()
                ' MoveFirst makes the Norte row current, and the refused update leaves its name as
                ' Norte in Datos.
                oTabla.NOKOSU = New String("X"c, 60)
                oResultados.Add(oTabla.Guardar())
                oResultados.Add(oTabla.Datos.Rows(0)("NOKOSU"))
                ' A row deleted on the server that Datos does not hold.
                Sucursal("S02", "Sur")
                ' The current row's code becomes S02, a row only the server holds. Eliminar still
                ' deletes it there, bringing the server count back to 1.
                oTabla.KOSU = "S02"
                oResultados.Add(oTabla.Eliminar())
                oResultados.Add(Sql("SELECT COUNT(*) FROM TABSU"))
                oTabla.Cancelar()
                oResultados.Add(oTabla.Count)
            End Sub)

        ' COUNT(*) comes back from Sql as a Long, hence 1L, beside the Integer results.
        Assert.Equal(New Object() {1, "Nueva", 1, "Cambiada", "Cambiada", 1, 1L, 1, 0, 1, 0, "Norte", 1, 1L, 1}, oResultados)
    End Sub
End Class
