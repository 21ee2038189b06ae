Imports System.Data.SqlClient
Imports System.Threading

' One database and one settings key are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts and ends with empty tables and no saved branch. Rows go in through the
''' program's own connection string, so through the SQL Server stand-in into MariaDB.
''' </summary>
Public MustInherit Class Prueba
    Implements IDisposable

    Protected Sub New()
        Limpia()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Limpia()
    End Sub

    Private Shared Sub Limpia()
        Sql("DELETE FROM TABSU")
        Sql("DELETE FROM MAEDDO")
        Sql("DELETE FROM MAEST")
        SaveSetting("InfoSucursal", "Sucursal", "Codigo", "")
    End Sub

    Protected Shared Function Sql(ByVal sSql As String, ParamArray oValores() As Object) As Object
        Using oCon As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("clsTablaTABSU").ConnectionString)
            oCon.Open()
            Using oCmd As New SqlCommand(sSql, oCon)
                For i As Integer = 0 To oValores.Length - 1
                    oCmd.Parameters.AddWithValue("@p" & i, oValores(i))
                Next
                Return oCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Protected Shared Sub Sucursal(ByVal sKosu As String, ByVal sNokosu As String)
        Sql("INSERT INTO TABSU (EMPRESA, KOSU, NOKOSU) VALUES ('01', @p0, @p1)", sKosu, sNokosu)
    End Sub

    ''' <summary>A sale line of MAEDDO and, when given, the product's stock row in MAEST.</summary>
    Protected Shared Sub Venta(ByVal sSucursal As String, ByVal sProducto As String, ByVal sNombre As String, ByVal dFecha As DateTime,
                               Optional ByVal sTido As String = "BLV", Optional ByVal sTipr As String = "FPN", Optional ByVal oStock As Double? = 0)
        Sql("INSERT INTO MAEDDO (EMPRESA, SULIDO, KOPRCT, NOKOPR, TIDO, TIPR, FEEMLI) VALUES ('01', @p0, @p1, @p2, @p3, @p4, @p5)",
            sSucursal, sProducto, sNombre, sTido, sTipr, dFecha)
        If oStock.HasValue Then Sql("INSERT INTO MAEST (EMPRESA, KOSU, KOPR, STFI1) VALUES ('01', @p0, @p1, @p2)", sSucursal, sProducto, oStock.Value)
    End Sub

    Protected Shared Function Lineas(ParamArray sLineas() As String) As String
        Return String.Concat(sLineas.Select(Function(s) s & Environment.NewLine))
    End Function

    Protected Shared Function Control(Of T As Control)(ByVal f As Form, ByVal sNombre As String) As T
        Return CType(f.Controls(sNombre), T)
    End Function
End Class

''' <summary>
''' Runs steps on a thread of its own, as the program's UI thread, while a WinForms timer closes
''' each message box and records its text, and keeps what was written to standard output (where
''' the Excel stand-in shows the workbook).
''' </summary>
Public Class Sesion
    Public ReadOnly Mensajes As New List(Of String)
    Public Salida As String

    Public Sub New(ByVal Pasos As Action)
        Dim oError As Exception = Nothing
        Dim oHilo As New Thread(
            Sub()
                Dim oConsola As IO.TextWriter = Console.Out
                Dim oSalida As New IO.StringWriter
                Dim oReloj As System.Windows.Forms.Timer = Nothing
                Try
                    Console.SetOut(oSalida)
                    oReloj = New System.Windows.Forms.Timer With {.Interval = 50}
                    AddHandler oReloj.Tick, AddressOf CierraMensajes
                    oReloj.Start()
                    Pasos()
                Catch ex As Exception
                    oError = ex
                Finally
                    If oReloj IsNot Nothing Then oReloj.Dispose()
                    Console.SetOut(oConsola)
                    Salida = oSalida.ToString()
                End Try
            End Sub)
        oHilo.SetApartmentState(ApartmentState.STA)
        oHilo.Start()
        oHilo.Join()
        If oError IsNot Nothing Then Throw New Exception(oError.Message, oError)
    End Sub

    ''' <summary>Shows a new main window, so its Load runs, then runs the steps on it.</summary>
    Public Sub New(ByVal Pasos As Action(Of frmPrincipal))
        Me.New(Sub()
                   Using f As New frmPrincipal
                       f.Show()
                       Pasos(f)
                   End Using
               End Sub)
    End Sub

    Private Sub CierraMensajes(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Mono's message box keeps its text in this field.
            Dim oTexto As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If oTexto IsNot Nothing Then
                Mensajes.Add(CStr(oTexto.GetValue(f)))
                f.Close()
            End If
        Next
    End Sub
End Class
