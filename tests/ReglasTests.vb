''' <summary>The rules the jobs rest on: the report's filter and title, and the free query's branches.</summary>
Public Class ReglasTests
    Inherits Prueba

    <Fact>
    Public Sub FiltroDelInforme_SoloVentasDelRangoDeLaSucursalSinStock()
        ' The range covers the three days up to yesterday, and each sale below sits just inside or
        ' just outside one edge of the filter.
        Dim dDesde As Date = Today.AddDays(-3), dHasta As Date = Today.AddDays(-1)
        Sucursal("S01", "Norte")
        ' A sale late on the end day still counts, so the end date covers that whole day. One day
        ' later (P2) or one second before the start (P3) falls out.
        Venta("S01", "P1", "Vendido el ultimo dia", dHasta.AddHours(23))
        Venta("S01", "P2", "Vendido despues", dHasta.AddDays(1))
        Venta("S01", "P3", "Vendido antes", dDesde.AddSeconds(-1))
        ' From here on, each sale breaks one rule: stock left, another branch, document type NCV,
        ' or product type OTR.
        Venta("S01", "P4", "Con stock", dDesde, oStock:=5)
        Venta("S02", "P5", "Otra sucursal", dDesde)
        Venta("S01", "P6", "Nota de credito", dDesde, sTido:="NCV")
        Venta("S01", "P7", "Otro tipo", dDesde, sTipr:="OTR")
        ' P8 has two sales in range, and the second passes Nothing as stock. The report is
        ' expected to list P8 once, with stock 0.
        Venta("S01", "P8", "Vendido dos veces", dDesde, sTido:="FCV")
        Venta("S01", "P8", "Vendido dos veces", dDesde.AddDays(1), oStock:=Nothing)

        Dim oSesion As New Sesion(
            Sub(f)
                Control(Of DateTimePicker)(f, "dPDesde").Value = dDesde
                Control(Of DateTimePicker)(f, "dPHasta").Value = dHasta
                ' Index 0 is S01, the only branch registered in this test.
                Control(Of ComboBox)(f, "cmbSucursales").SelectedIndex = 0
                Control(Of Button)(f, "btnGenerar").PerformClick()
            End Sub)

        ' Blank lines are dropped so the indices count only written lines: the sheet line comes
        ' first, then the title.
        Dim sLineas() As String = oSesion.Salida.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' When start and end fall on different days, the title names both dates rather than the
        ' single-day form.
        Assert.Equal("VENTAS ULTIMO ITEM entre el " & dDesde.ToShortDateString & " y el " & dHasta.ToShortDateString, sLineas(1))
        ' Skip(5) passes the sheet, title, company, branch and column header lines. Sorting keeps
        ' the check independent of row order.
        Assert.Equal({"P1" & vbTab & "Vendido el ultimo dia" & vbTab & "0", "P8" & vbTab & "Vendido dos veces" & vbTab & "0"},
                     sLineas.Skip(5).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub ConsultaLibre_DevuelveFilasOAfectadasYMuestraElErrorDeLaBase()
        Sucursal("S01", "Norte")
        Sucursal("S02", "Sur")
        Dim oTabla As New clsTablaTABSU
        Dim oResultados As New List(Of Object)

        Dim oSesion As New Sesion(
            Sub()
                ' For this UPDATE, EjecutaQry gives the affected count (1). For a SELECT, it gives
                ' the rows read and leaves them in Datos.
                oResultados.Add(oTabla.EjecutaQry("UPDATE TABSU SET NOKOSU = 'Centro' WHERE KOSU = 'S02'"))
                ' The leading space is part of the case. The expected 0, and the later SELECT
                ' still finding S02, show that this statement removes nothing.
                oResultados.Add(oTabla.EjecutaQry(" DELETE FROM TABSU"))
                oResultados.Add(oTabla.EjecutaQry("SELECT KOSU, NOKOSU FROM TABSU WHERE NOKOSU = 'Centro'"))
                oResultados.Add(oTabla.Datos.Rows(0)("KOSU"))
                ' A failing query gives 0, leaves Count at 0 and sends the server's text to
                ' Mensajes without stopping the session.
                oResultados.Add(oTabla.EjecutaQry("SELECT * FROM NOEXISTE"))
                oResultados.Add(oTabla.Count)
                ' The same Parametros serve a second query, on a connection built from its parts.
                oTabla.DireccionDatos = "127.0.0.1,8058"
                oTabla.ProveedorDeDatos = "SQLOLEDB"
                oTabla.ParametrosConexion = ";database=rd083bd02"
                oTabla.Parametros.Add(New SqlClient.SqlParameter("@Kosu", "S02"))
                oResultados.Add(oTabla.EjecutaQry("SELECT * FROM TABSU WHERE KOSU = @Kosu"))
                oResultados.Add(oTabla.EjecutaQry("SELECT * FROM TABSU WHERE KOSU = @Kosu"))
            End Sub)

        Assert.Equal(New Object() {1, 0, 1, "S02", 0, 0, 1, 1}, oResultados)
        ' Mono's SqlException repeats the server's message in its own Message.
        Assert.StartsWith("Table 'rd083bd02.NOEXISTE' doesn't exist", oSesion.Mensajes.Single())
    End Sub

    <Fact>
    Public Sub TablaDelInforme_CargaConSusParametrosYSoloCambiaDatosConLaBase()
        Sucursal("S01", "Norte")
        Venta("S01", "P1", "Martillo", Today)
        Venta("S01", "P2", "Clavo", Today)
        Dim oTabla As New clsTablaULTIMOITEM
        Dim oResultados As New List(Of Object)

        Dim oSesion As New Sesion(
            Sub()
                oTabla.DireccionDatos = "127.0.0.1,8058"
                oTabla.ProveedorDeDatos = "SQLOLEDB"
                oTabla.ParametrosConexion = ";database=rd083bd02"
                oTabla.Parametros.Add(New SqlClient.SqlParameter("@Sucursal", "S01"))
                oTabla.Parametros.Add(New SqlClient.SqlParameter("@FechaInicial", Today))
                oTabla.Parametros.Add(New SqlClient.SqlParameter("@FechaFinal", Today.AddDays(1)))
                ' Both sales are on Today in S01, inside @FechaInicial and @FechaFinal, so two
                ' rows load.
                oTabla.RecargaDatosTabla()
                oResultados.Add(oTabla.CantidadRegistros)
                oResultados.Add(oTabla.EjecutaQry("SELECT KOPRCT, NOKOPR FROM MAEDDO WHERE SULIDO = @Sucursal"))
                oResultados.Add(oTabla.EjecutaQry("SELECT KOPRCT, NOKOPR FROM MAEDDO WHERE SULIDO = @Sucursal"))
                ' With two rows loaded, setting Indice to Count reads KOPRCT as an empty string
                ' rather than failing.
                oTabla.Indice = oTabla.Count
                oResultados.Add(oTabla.KOPRCT)
                oTabla.MoveFirst()
                ' Cancelar after MoveFirst keeps the two loaded rows, as the next Count shows.
                oTabla.Cancelar()
                oResultados.Add(oTabla.Count)
                ' A product Datos does not hold; QUERY is no table of the database, so nothing is saved.
                oTabla.KOPRCT = "P9"
                oResultados.Add(oTabla.Guardar())
                oResultados.Add(oTabla.Eliminar())
            End Sub)

        Assert.Equal(New Object() {2, 2, 2, "", 2, 0, 0}, oResultados)
    End Sub
End Class
