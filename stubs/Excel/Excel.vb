' Stand-in for Excel (Microsoft.Office.Interop.Excel): there is no Excel and no COM on this machine.
' Only the types and members frmPrincipal uses. Cells keep what is written to them; fonts,
' alignment and widths are kept, not drawn. Setting Application.Visible writes the workbook to
' standard output: a "[name]" line per sheet, left to right, then each row that holds a value,
' its cells from column A joined by tabs. Enum and constant values are this stand-in's own.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlUnderlineStyle
        xlUnderlineStyleNone
    End Enum

    Public Enum XlThemeColor
        xlThemeColorLight1
    End Enum

    Public Enum XlThemeFont
        xlThemeFontMinor
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter
        xlHAlignRight
    End Enum

    Public Enum XlPrintLocation
        xlPrintNoComments
    End Enum

    Public Enum XlPageOrientation
        xlPortrait
    End Enum

    Public Enum XlPaperSize
        xlPaperLetter
    End Enum

    Public Enum XlOrder
        xlDownThenOver
    End Enum

    Public Enum XlPrintErrors
        xlPrintErrorsDisplayed
    End Enum

    Public Enum Constants
        xlAutomatic
    End Enum

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks(Me)
        Public Property Selection As Object
        Public Property ActiveCell As Range
        Public Property PrintCommunication As Boolean
        Friend ActiveWorkbook As Workbook
        Private lcl_Visible As Boolean

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWorkbook.HojaActiva
            End Get
        End Property

        Public Function Range(ByVal Cell As String) As Range
            Return ActiveWorkbook.HojaActiva.Range(Cell)
        End Function

        Public Function InchesToPoints(ByVal Inches As Double) As Double
            Return Inches * 72
        End Function

        Public Property Visible As Boolean
            Get
                Return lcl_Visible
            End Get
            Set(ByVal value As Boolean)
                lcl_Visible = value
                If value Then
                    For Each oLibro As Workbook In Workbooks.Items
                        oLibro.Write(Console.Out)
                    Next
                    Console.Out.Flush()
                End If
            End Set
        End Property
    End Class

    Public Class Workbooks
        Private ReadOnly lcl_Application As Application
        Friend ReadOnly Items As New List(Of Workbook)

        Friend Sub New(ByVal oApplication As Application)
            lcl_Application = oApplication
        End Sub

        Public Function Add() As Workbook
            Dim oLibro As New Workbook(lcl_Application)
            Items.Add(oLibro)
            lcl_Application.ActiveWorkbook = oLibro
            Return oLibro
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly Application As Application
        Public ReadOnly Property Sheets As Sheets
        Friend HojaActiva As Worksheet

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return HojaActiva
            End Get
        End Property

        Friend Sub New(ByVal oApplication As Application)
            Application = oApplication
            Sheets = New Sheets(Me)
            Sheets.Add()
        End Sub

        Friend Sub Write(ByVal oSalida As IO.TextWriter)
            For Each oHoja As Worksheet In Sheets.Items
                oSalida.WriteLine("[" & oHoja.Name & "]")
                oHoja.Write(oSalida)
            Next
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly lcl_Workbook As Workbook
        Friend ReadOnly Items As New List(Of Worksheet)
        Private lcl_Creadas As Integer

        Friend Sub New(ByVal oWorkbook As Workbook)
            lcl_Workbook = oWorkbook
        End Sub

        ''' <summary>Inserts a new sheet before the active one and makes it active.</summary>
        Public Function Add() As Worksheet
            lcl_Creadas += 1
            Dim oHoja As New Worksheet(lcl_Workbook, "Hoja" & lcl_Creadas)
            Dim iPosicion As Integer = Items.IndexOf(lcl_Workbook.HojaActiva)
            Items.Insert(Math.Max(iPosicion, 0), oHoja)
            lcl_Workbook.HojaActiva = oHoja
            Return oHoja
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly lcl_Workbook As Workbook
        Private ReadOnly lcl_Celdas As New Dictionary(Of String, Range)
        Public Property Name As String

        Friend Sub New(ByVal oWorkbook As Workbook, ByVal sName As String)
            lcl_Workbook = oWorkbook
            Name = sName
        End Sub

        ''' <summary>One cell, by its A1 reference, such as "B4".</summary>
        Public Function Range(ByVal Cell As String) As Range
            Dim sClave As String = Cell.ToUpperInvariant()
            If Not lcl_Celdas.ContainsKey(sClave) Then lcl_Celdas(sClave) = New Range(lcl_Workbook.Application, sClave)
            Return lcl_Celdas(sClave)
        End Function

        Public Sub Activate()
            lcl_Workbook.HojaActiva = Me
        End Sub

        Public Sub Delete()
            Dim oHojas As List(Of Worksheet) = lcl_Workbook.Sheets.Items
            Dim iPosicion As Integer = oHojas.IndexOf(Me)
            oHojas.Remove(Me)
            If lcl_Workbook.HojaActiva Is Me AndAlso oHojas.Count > 0 Then
                lcl_Workbook.HojaActiva = oHojas(Math.Min(iPosicion, oHojas.Count - 1))
            End If
        End Sub

        Friend Sub Write(ByVal oSalida As IO.TextWriter)
            Dim oFilas As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, String))
            For Each oCelda As Range In lcl_Celdas.Values
                Dim sValor As String = If(oCelda.Formula Is Nothing, "", CStr(oCelda.Formula))
                If sValor = "" Then Continue For
                If Not oFilas.ContainsKey(oCelda.Row) Then oFilas(oCelda.Row) = New SortedDictionary(Of Integer, String)
                oFilas(oCelda.Row)(oCelda.Column) = sValor
            Next
            For Each oFila As SortedDictionary(Of Integer, String) In oFilas.Values
                Dim sCeldas(oFila.Keys.Max() - 1) As String
                For Each oCelda As KeyValuePair(Of Integer, String) In oFila
                    sCeldas(oCelda.Key - 1) = oCelda.Value
                Next
                oSalida.WriteLine(String.Join(vbTab, sCeldas))
            Next
        End Sub
    End Class

    Public Class Range
        Private ReadOnly lcl_Application As Application
        Friend ReadOnly Row As Integer
        Friend ReadOnly Column As Integer
        Friend ReadOnly Runs As New List(Of Characters)
        Public Property Formula As Object
        Public Property HorizontalAlignment As Object
        Public Property ColumnWidth As Object
        Public ReadOnly Property Font As New Font

        Friend Sub New(ByVal oApplication As Application, ByVal sCelda As String)
            lcl_Application = oApplication
            Dim i As Integer = 0
            While i < sCelda.Length AndAlso Char.IsLetter(sCelda(i))
                Column = Column * 26 + AscW(sCelda(i)) - AscW("A"c) + 1
                i += 1
            End While
            Row = Integer.Parse(sCelda.Substring(i))
        End Sub

        Public Sub [Select]()
            lcl_Application.Selection = Me
            lcl_Application.ActiveCell = Me
        End Sub

        Public Function Characters(ByVal Start As Integer, ByVal Length As Integer) As Characters
            Dim oTramo As New Characters(Start, Length)
            Runs.Add(oTramo)
            Return oTramo
        End Function
    End Class

    Public Class Characters
        Public ReadOnly Start As Integer
        Public ReadOnly Length As Integer
        Public ReadOnly Property Font As New Font

        Friend Sub New(ByVal iStart As Integer, ByVal iLength As Integer)
            Start = iStart
            Length = iLength
        End Sub
    End Class

    Public Class Font
        Public Property Name As Object
        Public Property FontStyle As Object
        Public Property Size As Object
        Public Property Bold As Object
        Public Property Strikethrough As Object
        Public Property Superscript As Object
        Public Property Subscript As Object
        Public Property OutlineFont As Object
        Public Property Shadow As Object
        Public Property Underline As Object
        Public Property ThemeColor As Object
        Public Property TintAndShade As Object
        Public Property ThemeFont As Object
    End Class
End Namespace
