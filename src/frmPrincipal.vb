' Lets the user pick a branch and a date range, then builds an Excel workbook that lists the
' products sold at that branch in that range whose MAEST.STFI1 value is zero. On load, the branch
' rows in clsTablaTABSU fill the combo, and the last chosen branch code is restored from the
' user's saved settings; every later choice is written back. The Generar button either fills one
' sheet for the chosen branch (GeneraInforme) or one sheet per branch (GeneraInformeTodas). Both
' first check the dates with ValidaFechas, run the same parameterised query through
' clsTablaULTIMOITEM, write the rows by Excel interop, and show Excel only when done. The
' oSucursales cursor is shared by the load code, the combo handler and the all-branches loop.
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient

Public Class frmPrincipal

    ''' <summary>
    ''' Branch table and cursor shared by the whole form. Inicializa and the combo handler
    ''' reposition it with Buscar, and GeneraInformeTodas walks it backwards, leaving it before the
    ''' first row.
    ''' </summary>
    Private oSucursales As New clsTablaTABSU
    ''' <summary>
    ''' Set to True only while Inicializa runs and back to False at its end.
    ''' </summary>
    Private Interno As Boolean
    Public KOSU As String

    Private Sub frmPrincipal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Inicializa()
    End Sub

    ''' <summary>
    ''' Order matters here: the combo must be filled before the saved code is matched against its
    ''' items. Setting SelectedIndex fires cmbSucursales_SelectedIndexChanged, which looks the
    ''' branch up again and re-saves the same code.
    ''' </summary>
    Private Sub Inicializa()
        Interno = True
        oSucursales.RecargaDatosTabla()
        oSucursales.MoveFirst()

        While Not oSucursales.EOF
            cmbSucursales.Items.Add(oSucursales.NOKOSU.Trim)
            oSucursales.MoveNext()
        End While

        ' Reads the per-user setting stored under InfoSucursal/Sucursal/Codigo, with an empty
        ' default when the key has never been written.
        KOSU = GetSetting("InfoSucursal", "Sucursal", "Codigo", "")

        ' On a first run nothing is selected, so KOSU stays empty until the user picks a branch.
        If KOSU <> "" Then
            Dim ListIndex As Integer = 0
            ' Relies on Buscar leaving the row with this code current, so that NOKOSU below gives
            ' that branch's name for matching against the trimmed combo texts.
            oSucursales.Buscar(KOSU, "KOSU")
            ' The index is counted by hand while walking the items. If no item matches, for
            ' example because the saved code is no longer in the table, the combo stays
            ' unselected.
            For Each Elemento As String In cmbSucursales.Items
                If Elemento = oSucursales.NOKOSU.Trim Then
                    cmbSucursales.SelectedIndex = ListIndex
                    Exit For
                End If
                ListIndex += 1
            Next
        End If

        ' Both pickers start at midnight today, so a fresh form gives a one-day range and the
        ' single-date title.
        dPDesde.Value = Today
        dPHasta.Value = Today
        Interno = False

    End Sub

    ''' <summary>
    ''' The lookup uses the displayed name rather than an index, so the code comes from whichever
    ''' row Buscar finds with that name.
    ''' </summary>
    Private Sub cmbSucursales_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSucursales.SelectedIndexChanged
        oSucursales.Buscar(cmbSucursales.Text, "NOKOSU")
        KOSU = oSucursales.KOSU
        ' Persists the choice at once, so the next start of the form reselects this branch.
        SaveSetting("InfoSucursal", "Sucursal", "Codigo", KOSU)
    End Sub

    ''' <summary>
    ''' The CBTodas check box chooses between one sheet for the selected branch and one sheet for
    ''' every branch in the table.
    ''' </summary>
    Private Sub btnGenerar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerar.Click
        If Not CBTodas.Checked Then
            GeneraInforme()
        Else
            GeneraInformeTodas()
        End If
    End Sub

    ''' <summary>
    ''' Builds one worksheet per branch. The loop goes from the last branch to the first, and each
    ''' new sheet is added before the active one, so the finished tabs read in table order. The last
    ''' sheet added inside the loop is never filled, so it is deleted after the loop.
    ''' </summary>
    Private Sub GeneraInformeTodas()

        If Not ValidaFechas() Then
            Exit Sub
        End If


        Cursor = Cursors.WaitCursor

        Dim WSheet As Microsoft.Office.Interop.Excel.Worksheet

        Dim Fila As Integer
        Dim Columna As String

        Dim AppExcel As Microsoft.Office.Interop.Excel.Application
        Dim oLibro As Microsoft.Office.Interop.Excel.Workbook

        ' Starts a new, hidden Excel instance with one new workbook; its first sheet receives the
        ' last branch.
        AppExcel = New Microsoft.Office.Interop.Excel.Application
        oLibro = AppExcel.Workbooks.Add
        WSheet = CType(oLibro.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)

        Fila = 2
        Columna = "A"

        ' Starts at the last row, and MovePrevious below walks back until BOF, which covers every
        ' branch once.
        oSucursales.MoveLast()

        While Not oSucursales.BOF

            ' Row and column are reset for each sheet, because every branch gets the same layout
            ' starting at A2.
            Fila = 2
            Columna = "A"

            ' A fresh query object for each branch, so the three parameters added below do not
            ' pile up on top of the previous branch's parameters.
            Dim oTabla As New clsTablaULTIMOITEM
            Dim SQL As String

            ' The tab is named with the raw branch name, not trimmed as it is in the combo.
            WSheet.Name = oSucursales.NOKOSU

            AppExcel.Range("A1").Select()

            With AppExcel.Selection.Font
                .Name = "Calibri"
                .FontStyle = "Negrita"
                .Size = 16
                .Strikethrough = False
                .Superscript = False
                .Subscript = False
                .OutlineFont = False
                .Shadow = False
                .Underline = Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone
                .ThemeColor = Microsoft.Office.Interop.Excel.XlThemeColor.xlThemeColorLight1
                .TintAndShade = 0
                .ThemeFont = Microsoft.Office.Interop.Excel.XlThemeFont.xlThemeFontMinor
            End With


            ' The single-date wording is used only when both picker values are exactly equal,
            ' including the time of day they carry.
            If dPDesde.Value = dPHasta.Value Then
                AppExcel.Selection.formula = "VENTAS ULTIMO ITEM AL " + dPDesde.Value.ToShortDateString
            Else
                AppExcel.Selection.formula = "VENTAS ULTIMO ITEM entre el " + dPDesde.Value.ToShortDateString + " y el " + dPHasta.Value.ToShortDateString
            End If


            ' Layout: A1 is the title, A2 a fixed heading, A3 the branch, A4 the column headers,
            ' and data starts at row 5.
            WSheet.Range(Columna & Fila.ToString).Formula = "CENTRO CONSTRUCTOR RALVELIO"
            Fila = 3
            WSheet.Range(Columna & Fila.ToString).Formula = "SUCURSAL: " & oSucursales.NOKOSU

            WSheet.Range(Columna & Fila.ToString).Select()

            ' The first 10 characters are the "SUCURSAL: " label, which stays in normal weight.
            With AppExcel.ActiveCell.Characters(Start:=1, Length:=10).Font
                .Name = "Calibri"
                .FontStyle = "Normal"
                .Size = 11
                .Strikethrough = False
                .Superscript = False
                .Subscript = False
                .OutlineFont = False
                .Shadow = False
                .Underline = Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone
                .ThemeColor = Microsoft.Office.Interop.Excel.XlThemeColor.xlThemeColorLight1
                .TintAndShade = 0
                .ThemeFont = Microsoft.Office.Interop.Excel.XlThemeFont.xlThemeFontMinor
            End With


            ' The rest of the text, the branch name, is made bold. For "SUCURSAL: NORTE" (15
            ' characters) this is Start 11, Length 15 - 10 = 5.
            With AppExcel.ActiveCell.Characters(Start:=11, Length:=Len(AppExcel.ActiveCell.Formula) - 10).Font
                .Name = "Calibri"
                .FontStyle = "Negrita"
                .Size = 11
                .Strikethrough = False
                .Superscript = False
                .Subscript = False
                .OutlineFont = False
                .Shadow = False
                .Underline = Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone
                .ThemeColor = Microsoft.Office.Interop.Excel.XlThemeColor.xlThemeColorLight1
                .TintAndShade = 0
                .ThemeFont = Microsoft.Office.Interop.Excel.XlThemeFont.xlThemeFontMinor
            End With

            Fila = 4

            ' Only columns A and B get fixed widths (15 and 50); column C keeps Excel's default
            ' width.
            With WSheet.Range(Columna & Fila.ToString)
                .Formula = "CODIGO"
                .Font.Bold = True
                .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                .ColumnWidth = 15
            End With

            Columna = "B"

            With WSheet.Range(Columna & Fila.ToString)
                .Formula = "PRODUCTO"
                .Font.Bold = True
                .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                .ColumnWidth = 50
            End With

            Columna = "C"

            With WSheet.Range(Columna & Fila.ToString)
                .Formula = "STOCK"
                .Font.Bold = True
                .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
            End With

            ' DISTINCT over code, name, stock and branch gives one row per product, however many
            ' sale lines it had. The NOLOCK hint on MAEDDO reads without taking shared locks.
            ' Because of the STFI1 = 0 filter, the STOCK column always shows 0.
            SQL = ""
            SQL = SQL + "SELECT DISTINCT "
            SQL = SQL + "MAEDDO.KOPRCT, "
            SQL = SQL + "MAEDDO.NOKOPR, "
            SQL = SQL + "MAEST.STFI1, "
            SQL = SQL + "MAEDDO.SULIDO "
            SQL = SQL + "FROM MAEDDO WITH ( NOLOCK ) INNER JOIN "
            SQL = SQL + "MAEST ON "
            SQL = SQL + "MAEDDO.EMPRESA = MAEST.EMPRESA AND "
            SQL = SQL + "MAEDDO.SULIDO = MAEST.KOSU AND "
            SQL = SQL + "MAEDDO.KOPRCT = MAEST.KOPR "
            SQL = SQL + "WHERE "
            SQL = SQL + "(MAEDDO.SULIDO = @Sucursal ) AND "
            SQL = SQL + "(MAEDDO.TIDO IN ('BLV', 'FCV')) AND "
            SQL = SQL + "(MAEDDO.FEEMLI >= @FechaInicial) AND (MAEDDO.FEEMLI < @FechaFinal) AND "
            SQL = SQL + "(MAEST.STFI1 = 0)  AND "
            SQL = SQL + "MAEDDO.TIPR='FPN'"

            oTabla.Parametros.Add(New SqlParameter() With {
                                      .ParameterName = "FechaInicial",
                                      .DbType = DbType.Date,
                                      .Value = dPDesde.Value})

            ' The end is exclusive and set one day past Hasta, so FEEMLI values with a time on the
            ' last day still count. Desde on day 1 and Hasta on day 3 give FEEMLI >= day 1 and <
            ' day 4.
            oTabla.Parametros.Add(New SqlParameter() With {
                                      .ParameterName = "FechaFinal",
                                      .DbType = DbType.Date,
                                      .Value = DateAdd(DateInterval.Day, 1, dPHasta.Value)})

            ' Here the branch code comes from the current table row, not from the KOSU field.
            oTabla.Parametros.Add(New SqlParameter() With {
                                      .ParameterName = "Sucursal",
                                      .DbType = DbType.String,
                                      .Value = oSucursales.KOSU})

            ' The query is sent with the three named parameters, so dates and the branch code are
            ' never spliced into the SQL text.
            oTabla.EjecutaQry(SQL)

            oTabla.MoveFirst()

            Fila = 5
            ' When the query returns nothing, the sheet keeps just the headings.
            While Not oTabla.EOF

                Columna = "A"
                With WSheet.Range(Columna & Fila.ToString)
                    .Formula = oTabla.KOPRCT
                    .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                End With

                Columna = "B"
                With WSheet.Range(Columna & Fila.ToString)
                    .Formula = oTabla.NOKOPR
                End With

                Columna = "C"
                With WSheet.Range(Columna & Fila.ToString)
                    .Formula = oTabla.STFI1
                    .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                End With

                Fila = Fila + 1
                oTabla.MoveNext()

            End While


            WSheet.Range("B4").Select()
            ' The added sheet becomes the active one, so the unqualified AppExcel.Range("A1") on
            ' the next pass writes to it.
            WSheet = oLibro.Sheets.Add


            oSucursales.MovePrevious()
        End While


        ' WSheet is the blank sheet added in the final pass of the loop.
        WSheet.Delete()


        ' Excel is shown only after all sheets are filled, and it is handed to the user still
        ' open.
        AppExcel.Visible = True

        Cursor = Cursors.Default

        MsgBox("Informe Terminado")

    End Sub

    ''' <summary>
    ''' Same layout and query as the all-branches report, but for the single branch in KOSU, on the
    ''' workbook's first sheet.
    ''' </summary>
    Private Sub GeneraInforme()

        If Not ValidaFechas() Then
            Exit Sub
        End If


        Cursor = Cursors.WaitCursor

        Dim WSheet As Microsoft.Office.Interop.Excel.Worksheet

        Dim Fila As Integer
        Dim Columna As String

        ' A single query object is enough here, because the parameters are added only once.
        Dim oTabla As New clsTablaULTIMOITEM
        Dim SQL As String

        Dim AppExcel As Microsoft.Office.Interop.Excel.Application
        Dim oLibro As Microsoft.Office.Interop.Excel.Workbook

        AppExcel = New Microsoft.Office.Interop.Excel.Application
        oLibro = AppExcel.Workbooks.Add
        WSheet = CType(oLibro.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)

        Fila = 2
        Columna = "A"

        AppExcel.Range("A1").Select()

        With AppExcel.Selection.Font
            .Name = "Calibri"
            .FontStyle = "Negrita"
            .Size = 16
            .Strikethrough = False
            .Superscript = False
            .Subscript = False
            .OutlineFont = False
            .Shadow = False
            .Underline = Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone
            .ThemeColor = Microsoft.Office.Interop.Excel.XlThemeColor.xlThemeColorLight1
            .TintAndShade = 0
            .ThemeFont = Microsoft.Office.Interop.Excel.XlThemeFont.xlThemeFontMinor
        End With


        If dPDesde.Value = dPHasta.Value Then
            AppExcel.Selection.formula = "VENTAS ULTIMO ITEM AL " + dPDesde.Value.ToShortDateString
        Else
            AppExcel.Selection.formula = "VENTAS ULTIMO ITEM entre el " + dPDesde.Value.ToShortDateString + " y el " + dPHasta.Value.ToShortDateString
        End If


        WSheet.Range(Columna & Fila.ToString).Formula = "CENTRO CONSTRUCTOR RALVELIO"
        Fila = 3
        ' The label uses the combo text, while the query below filters by KOSU. Both come from the
        ' same choice through the combo handler.
        WSheet.Range(Columna & Fila.ToString).Formula = "SUCURSAL: " & cmbSucursales.Text

        WSheet.Range(Columna & Fila.ToString).Select()

        With AppExcel.ActiveCell.Characters(Start:=1, Length:=10).Font
            .Name = "Calibri"
            .FontStyle = "Normal"
            .Size = 11
            .Strikethrough = False
            .Superscript = False
            .Subscript = False
            .OutlineFont = False
            .Shadow = False
            .Underline = Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone
            .ThemeColor = Microsoft.Office.Interop.Excel.XlThemeColor.xlThemeColorLight1
            .TintAndShade = 0
            .ThemeFont = Microsoft.Office.Interop.Excel.XlThemeFont.xlThemeFontMinor
        End With


        With AppExcel.ActiveCell.Characters(Start:=11, Length:=Len(AppExcel.ActiveCell.Formula) - 10).Font
            .Name = "Calibri"
            .FontStyle = "Negrita"
            .Size = 11
            .Strikethrough = False
            .Superscript = False
            .Subscript = False
            .OutlineFont = False
            .Shadow = False
            .Underline = Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone
            .ThemeColor = Microsoft.Office.Interop.Excel.XlThemeColor.xlThemeColorLight1
            .TintAndShade = 0
            .ThemeFont = Microsoft.Office.Interop.Excel.XlThemeFont.xlThemeFontMinor
        End With

        Fila = 4

        With WSheet.Range(Columna & Fila.ToString)
            .Formula = "CODIGO"
            .Font.Bold = True
            .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
            .ColumnWidth = 15
        End With

        Columna = "B"

        With WSheet.Range(Columna & Fila.ToString)
            .Formula = "PRODUCTO"
            .Font.Bold = True
            .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
            .ColumnWidth = 50
        End With

        Columna = "C"

        With WSheet.Range(Columna & Fila.ToString)
            .Formula = "STOCK"
            .Font.Bold = True
            .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
        End With

        SQL = "SELECT DISTINCT MAEDDO.KOPRCT, MAEDDO.NOKOPR, MAEST.STFI1, MAEDDO.SULIDO FROM MAEDDO WITH ( NOLOCK ) INNER JOIN MAEST ON MAEDDO.EMPRESA = MAEST.EMPRESA AND MAEDDO.SULIDO = MAEST.KOSU AND MAEDDO.KOPRCT = MAEST.KOPR WHERE (MAEDDO.SULIDO = @Sucursal ) AND (MAEDDO.TIDO IN ('BLV', 'FCV')) AND (MAEDDO.FEEMLI >= @FechaInicial) AND (MAEDDO.FEEMLI < @FechaFinal) AND (MAEST.STFI1 = 0)  AND MAEDDO.TIPR='FPN'"

        oTabla.Parametros.Add(New SqlParameter() With {
                                  .ParameterName = "FechaInicial",
                                  .DbType = DbType.Date,
                                  .Value = dPDesde.Value})

        oTabla.Parametros.Add(New SqlParameter() With {
                                  .ParameterName = "FechaFinal",
                                  .DbType = DbType.Date,
                                  .Value = DateAdd(DateInterval.Day, 1, dPHasta.Value)})

        ' If no branch was ever chosen, KOSU is empty here.
        oTabla.Parametros.Add(New SqlParameter() With {
                                  .ParameterName = "Sucursal",
                                  .DbType = DbType.String,
                                  .Value = KOSU})

        oTabla.EjecutaQry(SQL)

        oTabla.MoveFirst()

        ' Rows are written from row 5 until the cursor reaches EOF, one product per row.
        Fila = 5
        While Not oTabla.EOF

            Columna = "A"
            With WSheet.Range(Columna & Fila.ToString)
                .Formula = oTabla.KOPRCT
                .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
            End With

            Columna = "B"
            With WSheet.Range(Columna & Fila.ToString)
                .Formula = oTabla.NOKOPR
            End With

            Columna = "C"
            With WSheet.Range(Columna & Fila.ToString)
                .Formula = oTabla.STFI1
                .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
            End With

            Fila = Fila + 1
            oTabla.MoveNext()

        End While

        ' Leaves the header cell selected when the user first sees the sheet.
        WSheet.Range("B4").Select()

        AppExcel.Visible = True

        Cursor = Cursors.Default

        MsgBox("Informe Terminado")

    End Sub

    ''' <summary>
    ''' Activates the given sheet, applies a letter-size portrait page setup with a page-number
    ''' header, then writes the same A1 title as the reports.
    ''' </summary>
    Private Sub InicializaHoja(ByRef AppExcel As Microsoft.Office.Interop.Excel.Application, ByRef Hoja As Microsoft.Office.Interop.Excel.Worksheet)

        Dim Start As Long

        Hoja.Activate()
        ' PrintCommunication is switched off around the PageSetup batches so Excel applies them
        ' without talking to the printer driver for each property. PrintArea is cleared in a
        ' separate block, with communication on.
        AppExcel.PrintCommunication = False

        With AppExcel.ActiveSheet.PageSetup
            .PrintTitleRows = ""
            .PrintTitleColumns = ""
        End With
        AppExcel.PrintCommunication = True
        With AppExcel.ActiveSheet.PageSetup
            .PrintArea = ""
        End With
        AppExcel.PrintCommunication = False
        With AppExcel.ActiveSheet.PageSetup
            .LeftHeader = "Fecha: 23-11-2020"
            .CenterHeader = "Centro Constructor Ralvelio"
            .RightHeader = "Pagina Nº &P"
            .LeftFooter = ""
            .CenterFooter = ""
            .RightFooter = ""
            .LeftMargin = AppExcel.InchesToPoints(0.708661417322835)
            .RightMargin = AppExcel.InchesToPoints(0.708661417322835)
            .TopMargin = AppExcel.InchesToPoints(0.748031496062992)
            .BottomMargin = AppExcel.InchesToPoints(0.748031496062992)
            .HeaderMargin = AppExcel.InchesToPoints(0.31496062992126)
            .FooterMargin = AppExcel.InchesToPoints(0.31496062992126)
            .PrintHeadings = False
            .PrintGridlines = False
            .PrintComments = Microsoft.Office.Interop.Excel.XlPrintLocation.xlPrintNoComments
            .PrintQuality = 600
            .CenterHorizontally = False
            .CenterVertically = False
            .Orientation = Microsoft.Office.Interop.Excel.XlPageOrientation.xlPortrait
            .Draft = False
            .PaperSize = Microsoft.Office.Interop.Excel.XlPaperSize.xlPaperLetter
            .FirstPageNumber = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
            .Order = Microsoft.Office.Interop.Excel.XlOrder.xlDownThenOver
            .BlackAndWhite = False
            .Zoom = 100
            .PrintErrors = Microsoft.Office.Interop.Excel.XlPrintErrors.xlPrintErrorsDisplayed
            .OddAndEvenPagesHeaderFooter = False
            .DifferentFirstPageHeaderFooter = False
            .ScaleWithDocHeaderFooter = True
            .AlignMarginsHeaderFooter = True
            .EvenPage.LeftHeader.Text = ""
            .EvenPage.CenterHeader.Text = ""
            .EvenPage.RightHeader.Text = ""
            .EvenPage.LeftFooter.Text = ""
            .EvenPage.CenterFooter.Text = ""
            .EvenPage.RightFooter.Text = ""
            .FirstPage.LeftHeader.Text = ""
            .FirstPage.CenterHeader.Text = ""
            .FirstPage.RightHeader.Text = ""
            .FirstPage.LeftFooter.Text = ""
            .FirstPage.CenterFooter.Text = ""
            .FirstPage.RightFooter.Text = ""
        End With
        On Error GoTo ErrHandler
ErrHandler:
        ' Pauses with communication off, then turns it back on. 200000 ticks of 100 ns each is
        ' about 20 ms of busy waiting.
        AppExcel.PrintCommunication = False
        Start = Now.Ticks + 200000
        Do
        Loop While Start > Now.Ticks
        AppExcel.PrintCommunication = True
        On Error GoTo 0

        ' The sheet was activated above, so this selects A1 of that sheet.
        AppExcel.Range("A1").Select()

        With AppExcel.Selection.Font
            .Name = "Calibri"
            .FontStyle = "Negrita"
            .Size = 16
            .Strikethrough = False
            .Superscript = False
            .Subscript = False
            .OutlineFont = False
            .Shadow = False
            .Underline = Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone
            .ThemeColor = Microsoft.Office.Interop.Excel.XlThemeColor.xlThemeColorLight1
            .TintAndShade = 0
            .ThemeFont = Microsoft.Office.Interop.Excel.XlThemeFont.xlThemeFontMinor
        End With


        If dPDesde.Value = dPHasta.Value Then
            AppExcel.Selection.formula = "VENTAS ULTIMO ITEM AL " + dPDesde.Value.ToShortDateString
        Else
            AppExcel.Selection.formula = "VENTAS ULTIMO ITEM entre el " + dPDesde.Value.ToShortDateString + " y el " + dPHasta.Value.ToShortDateString
        End If

    End Sub

    ''' <summary>
    ''' Re-checks the range as soon as either picker changes, so an inverted range is reported right
    ''' away as well as on Generar.
    ''' </summary>
    Private Sub dPHasta_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dPHasta.ValueChanged
        If Not ValidaFechas() Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Returns True unless Desde is later than Hasta. Equal dates pass and give the single-date
    ''' report title.
    ''' </summary>
    Private Function ValidaFechas() As Boolean
        ValidaFechas = True
        If dPDesde.Value > dPHasta.Value Then
            MsgBox("El valor de la fecha Final debe ser igual o mayor al de la Fecha Inicial", MsgBoxStyle.Critical, "Informe de Venta de Ultimo Item")
            ValidaFechas = False
        End If
    End Function

    ''' <summary>
    ''' Same check as for dPHasta. Nothing is changed on failure; the message is only shown.
    ''' </summary>
    Private Sub dPDesde_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dPDesde.ValueChanged
        If Not ValidaFechas() Then
            Exit Sub
        End If

    End Sub
End Class
