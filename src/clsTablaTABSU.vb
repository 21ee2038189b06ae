''' <summary>
''' Keeps an in-memory copy of the SQL Server table TABSU in the DataTable Datos and shows one row
''' at a time as a set of typed fields, with a cursor in the style of a recordset.
''' RecargaDatosTabla, or a select sent through EjecutaQry, fills Datos. The Move methods, the
''' Indice setter and Buscar then pick a row and call CargaDatos, which copies its columns into the
''' private fields that the public properties read and write. Agregar, Guardar and Eliminar send
''' those fields to the server as parameters over the shared oCon, which each of them opens and
''' closes, and then apply a successful change to Datos. When a command fails in Agregar, Guardar,
''' Eliminar or EjecutaQry, the error is shown in a message box and the call returns zero instead of
''' raising it.
''' </summary>
Public Class clsTablaTABSU
    ''' <summary>
    ''' Field initializers run before New, so this string from the configuration file is the
    ''' default, and New only falls back to the builder when it is empty.
    ''' </summary>
    Private lcl_ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("clsTablaTABSU").ConnectionString
    Private lcl_Tabla As String = "TABSU"
    Private lcl_DireccionDatos As String = ""
    Private lcl_ParametrosConexion As String
    Private lcl_ProveedorDeDatos As String = ""
    ''' <summary>
    ''' -1 means there is no current row. RecargaDatosTabla, the Move methods and the Indice setter
    ''' change it; Buscar and CargaDatos leave it as it is.
    ''' </summary>
    Private lcl_Indice As Integer = -1
    ''' <summary>
    ''' A snapshot of the row count that only RecargaDatosTabla and CuentaRegistros update, unlike
    ''' Count, which reads Datos live.
    ''' </summary>
    Private lcl_CantidadRegistros As Integer
    ''' <summary>
    ''' Only the four Move methods set or clear BOF and EOF; CargaDatos, Indice and Buscar never
    ''' touch them.
    ''' </summary>
    Private lcl_BOF As Boolean
    Private lcl_EOF As Boolean

    ''' <summary>
    ''' Each SqlParameter held here is attached to the select command in EjecutaQry and detached
    ''' again before that call returns.
    ''' </summary>
    Private lcl_Parametros As New Collection
    Public Property Parametros() As Collection
        Get
            Return lcl_Parametros
        End Get
        Set(ByVal value As Collection)
            lcl_Parametros = value
        End Set
    End Property

    Private lcl_CampoClave As String = "KOSU"

    Private lcl_EMPRESA As String
    Private lcl_KOSU As String
    Private lcl_KOFUSU As String
    Private lcl_NOKOSU As String
    Private lcl_CISU As String
    Private lcl_CMSU As String
    Private lcl_DISU As String
    Private lcl_FOSU As String
    Private lcl_IVADIFSU As Double
    Private lcl_DEPARTAME As String
    Private lcl_PROVINCIA As String
    Private lcl_DISTRITO As String
    Private lcl_URBANIZ As String
    Private lcl_CODUBIGEO As String
    Private lcl_DTSU As String
    Private lcl_URSU As String

    ''' <summary>
    ''' Datos is the shared cache that every navigation, search and save method works on; oCon is
    ''' opened and closed inside each server call.
    ''' </summary>
    Public Datos As New DataTable
    Public oCon As New SqlClient.SqlConnection
    Private lcl_Nuevo As Boolean = False

    Public Property Nuevo() As Boolean
        Get
            Return lcl_Nuevo
        End Get
        Set(ByVal value As Boolean)
            lcl_Nuevo = value
        End Set
    End Property


    ''' <summary>
    ''' Only the fields are blanked; Datos and the index stay as they are, and nothing reaches the
    ''' server until Agregar.
    ''' </summary>
    Public Sub NuevoRegistro()
        lcl_Nuevo = True
        Call LimpiaDatos()
    End Sub

    ''' <summary>
    ''' The fields are reloaded from the current row; Datos keeps its rows.
    ''' </summary>
    Public Sub Cancelar()
        lcl_Nuevo = False
        Call LimpiaDatos()
        Call CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' Reads the live row count, so it changes at once after Agregar appends or Eliminar removes a
    ''' row.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return Datos.Rows.Count()
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            BOF = lcl_BOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            EOF = lcl_EOF
        End Get
    End Property

    Public Property Indice() As Integer
        Get
            Return lcl_Indice
        End Get
        Set(ByVal value As Integer)
            ' Only values above lcl_CantidadRegistros are refused. Any other value is stored, and
            ' CargaDatos leaves the fields blank when the value names no row, as with -1.
            If value > lcl_CantidadRegistros Then
                Exit Property
            End If
            lcl_Indice = value
            Call CargaDatos(value)
        End Set
    End Property

    ''' <summary>
    ''' The fields are cleared first, so a bad index or a missing column gives "" or 0 instead of
    ''' the previous row's values. For example, with 3 rows and vIndice 3 the method exits with
    ''' every field blank.
    ''' </summary>
    Public Sub CargaDatos(ByVal vIndice As Integer)
        Call LimpiaDatos()

        If Datos.Rows.Count = 0 Or vIndice >= Datos.Rows.Count Or vIndice < 0 Then
            Exit Sub
        End If

        ' Each column is checked first, so a table filled by an EjecutaQry select of only some
        ' columns still loads; the absent columns stay blank.
        If Datos.Columns.Contains("EMPRESA") Then
            ' IIf evaluates both arms and returns Object, which is converted implicitly to the
            ' String field; a DBNull becomes "".
            lcl_EMPRESA = IIf(IsDBNull(Datos.Rows(vIndice)("EMPRESA")), "", Datos.Rows(vIndice)("EMPRESA"))
        End If
        If Datos.Columns.Contains("KOSU") Then
            lcl_KOSU = IIf(IsDBNull(Datos.Rows(vIndice)("KOSU")), "", Datos.Rows(vIndice)("KOSU"))
        End If
        If Datos.Columns.Contains("KOFUSU") Then
            lcl_KOFUSU = IIf(IsDBNull(Datos.Rows(vIndice)("KOFUSU")), "", Datos.Rows(vIndice)("KOFUSU"))
        End If
        If Datos.Columns.Contains("NOKOSU") Then
            lcl_NOKOSU = IIf(IsDBNull(Datos.Rows(vIndice)("NOKOSU")), "", Datos.Rows(vIndice)("NOKOSU"))
        End If
        If Datos.Columns.Contains("CISU") Then
            lcl_CISU = IIf(IsDBNull(Datos.Rows(vIndice)("CISU")), "", Datos.Rows(vIndice)("CISU"))
        End If
        If Datos.Columns.Contains("CMSU") Then
            lcl_CMSU = IIf(IsDBNull(Datos.Rows(vIndice)("CMSU")), "", Datos.Rows(vIndice)("CMSU"))
        End If
        If Datos.Columns.Contains("DISU") Then
            lcl_DISU = IIf(IsDBNull(Datos.Rows(vIndice)("DISU")), "", Datos.Rows(vIndice)("DISU"))
        End If
        If Datos.Columns.Contains("FOSU") Then
            lcl_FOSU = IIf(IsDBNull(Datos.Rows(vIndice)("FOSU")), "", Datos.Rows(vIndice)("FOSU"))
        End If
        If Datos.Columns.Contains("IVADIFSU") Then
            ' A null IVADIFSU becomes 0, the same value LimpiaDatos gives.
            lcl_IVADIFSU = IIf(IsDBNull(Datos.Rows(vIndice)("IVADIFSU")), 0, Datos.Rows(vIndice)("IVADIFSU"))
        End If
        If Datos.Columns.Contains("DEPARTAME") Then
            lcl_DEPARTAME = IIf(IsDBNull(Datos.Rows(vIndice)("DEPARTAME")), "", Datos.Rows(vIndice)("DEPARTAME"))
        End If
        If Datos.Columns.Contains("PROVINCIA") Then
            lcl_PROVINCIA = IIf(IsDBNull(Datos.Rows(vIndice)("PROVINCIA")), "", Datos.Rows(vIndice)("PROVINCIA"))
        End If
        If Datos.Columns.Contains("DISTRITO") Then
            lcl_DISTRITO = IIf(IsDBNull(Datos.Rows(vIndice)("DISTRITO")), "", Datos.Rows(vIndice)("DISTRITO"))
        End If
        If Datos.Columns.Contains("URBANIZ") Then
            lcl_URBANIZ = IIf(IsDBNull(Datos.Rows(vIndice)("URBANIZ")), "", Datos.Rows(vIndice)("URBANIZ"))
        End If
        If Datos.Columns.Contains("CODUBIGEO") Then
            lcl_CODUBIGEO = IIf(IsDBNull(Datos.Rows(vIndice)("CODUBIGEO")), "", Datos.Rows(vIndice)("CODUBIGEO"))
        End If
        If Datos.Columns.Contains("DTSU") Then
            lcl_DTSU = IIf(IsDBNull(Datos.Rows(vIndice)("DTSU")), "", Datos.Rows(vIndice)("DTSU"))
        End If
        If Datos.Columns.Contains("URSU") Then
            lcl_URSU = IIf(IsDBNull(Datos.Rows(vIndice)("URSU")), "", Datos.Rows(vIndice)("URSU"))
        End If

    End Sub

    ''' <summary>
    ''' With 5 rows and the index at 4, EOF becomes True, the index stays at 4 and the fields keep
    ''' row 4. An empty Datos with index -1 also meets the test, since -1 &gt;= -1.
    ''' </summary>
    Public Sub MoveNext()
        If lcl_Indice >= Datos.Rows.Count - 1 Then
            lcl_BOF = False : lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False : lcl_EOF = False
        lcl_Indice += 1
        Call CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' At index 0, or -1 on an empty table, only BOF is raised, and the fields and index stay
    ''' unchanged.
    ''' </summary>
    Public Sub MovePrevious()
        If lcl_Indice <= 0 Then
            lcl_BOF = True : lcl_EOF = False
            Exit Sub
        End If
        lcl_EOF = False : lcl_BOF = False
        lcl_Indice -= 1
        Call CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' An empty table raises BOF and EOF together and leaves the index where it was.
    ''' </summary>
    Public Sub MoveLast()
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True : lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False : lcl_EOF = False
        lcl_Indice = Datos.Rows.Count - 1
        Call CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' The usual call after RecargaDatosTabla, because that method sets the index without loading
    ''' the fields.
    ''' </summary>
    Public Sub MoveFirst()
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True : lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False : lcl_EOF = False
        lcl_Indice = 0
        Call CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' These blanks are also what Agregar sends for any property not set after NuevoRegistro.
    ''' </summary>
    Private Sub LimpiaDatos()
        lcl_EMPRESA = ""
        lcl_KOSU = ""
        lcl_KOFUSU = ""
        lcl_NOKOSU = ""
        lcl_CISU = ""
        lcl_CMSU = ""
        lcl_DISU = ""
        lcl_FOSU = ""
        lcl_IVADIFSU = 0
        lcl_DEPARTAME = ""
        lcl_PROVINCIA = ""
        lcl_DISTRITO = ""
        lcl_URBANIZ = ""
        lcl_CODUBIGEO = ""
        lcl_DTSU = ""
        lcl_URSU = ""

    End Sub

    ''' <summary>
    ''' Like every field property below, this one reads or writes only the private field. A change
    ''' reaches the server only through Agregar or Guardar, and reaches Datos only when they
    ''' succeed.
    ''' </summary>
    Public Property EMPRESA() As String
        Get
            EMPRESA = lcl_EMPRESA
        End Get
        Set(ByVal value As String)
            lcl_EMPRESA = value
        End Set
    End Property

    Public Property KOSU() As String
        Get
            KOSU = lcl_KOSU
        End Get
        Set(ByVal value As String)
            lcl_KOSU = value
        End Set
    End Property

    Public Property KOFUSU() As String
        Get
            KOFUSU = lcl_KOFUSU
        End Get
        Set(ByVal value As String)
            lcl_KOFUSU = value
        End Set
    End Property

    Public Property NOKOSU() As String
        Get
            NOKOSU = lcl_NOKOSU
        End Get
        Set(ByVal value As String)
            lcl_NOKOSU = value
        End Set
    End Property

    Public Property CISU() As String
        Get
            CISU = lcl_CISU
        End Get
        Set(ByVal value As String)
            lcl_CISU = value
        End Set
    End Property

    Public Property CMSU() As String
        Get
            CMSU = lcl_CMSU
        End Get
        Set(ByVal value As String)
            lcl_CMSU = value
        End Set
    End Property

    Public Property DISU() As String
        Get
            DISU = lcl_DISU
        End Get
        Set(ByVal value As String)
            lcl_DISU = value
        End Set
    End Property

    Public Property FOSU() As String
        Get
            FOSU = lcl_FOSU
        End Get
        Set(ByVal value As String)
            lcl_FOSU = value
        End Set
    End Property

    Public Property IVADIFSU() As Double
        Get
            IVADIFSU = lcl_IVADIFSU
        End Get
        Set(ByVal value As Double)
            lcl_IVADIFSU = value
        End Set
    End Property

    Public Property DEPARTAME() As String
        Get
            DEPARTAME = lcl_DEPARTAME
        End Get
        Set(ByVal value As String)
            lcl_DEPARTAME = value
        End Set
    End Property

    Public Property PROVINCIA() As String
        Get
            PROVINCIA = lcl_PROVINCIA
        End Get
        Set(ByVal value As String)
            lcl_PROVINCIA = value
        End Set
    End Property

    Public Property DISTRITO() As String
        Get
            DISTRITO = lcl_DISTRITO
        End Get
        Set(ByVal value As String)
            lcl_DISTRITO = value
        End Set
    End Property

    Public Property URBANIZ() As String
        Get
            URBANIZ = lcl_URBANIZ
        End Get
        Set(ByVal value As String)
            lcl_URBANIZ = value
        End Set
    End Property

    Public Property CODUBIGEO() As String
        Get
            CODUBIGEO = lcl_CODUBIGEO
        End Get
        Set(ByVal value As String)
            lcl_CODUBIGEO = value
        End Set
    End Property

    Public Property DTSU() As String
        Get
            DTSU = lcl_DTSU
        End Get
        Set(ByVal value As String)
            lcl_DTSU = value
        End Set
    End Property

    Public Property URSU() As String
        Get
            URSU = lcl_URSU
        End Get
        Set(ByVal value As String)
            lcl_URSU = value
        End Set
    End Property

    Public ReadOnly Property CantidadRegistros() As Integer
        Get
            CantidadRegistros = lcl_CantidadRegistros
        End Get
    End Property

    ''' <summary>
    ''' The new string is parsed with the OleDb builder so that lcl_ProveedorDeDatos and
    ''' lcl_DireccionDatos stay in step with it before oCon receives it.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            ConnectionString = lcl_ConnectionString
        End Get
        Set(ByVal value As String)
            lcl_ConnectionString = value
            Dim oCnn As New System.Data.OleDb.OleDbConnectionStringBuilder(value)
            lcl_ProveedorDeDatos = oCnn.Provider
            lcl_DireccionDatos = oCnn.DataSource
            oCon.ConnectionString = value

        End Set
    End Property

    Public ReadOnly Property Tabla() As String
        Get
            Tabla = lcl_Tabla
        End Get
    End Property

    ''' <summary>
    ''' This rebuilds the connection string from the data source alone, so any other key in the
    ''' current string (user, password, database) is dropped. The provider is only kept here, since
    ''' SqlConnection rejects a Provider key.
    ''' </summary>
    Public Property ProveedorDeDatos() As String
        Get
            ProveedorDeDatos = lcl_ProveedorDeDatos
        End Get
        Set(ByVal value As String)
            lcl_ProveedorDeDatos = value
            Dim oCnn As New System.Data.OleDb.OleDbConnectionStringBuilder
            oCnn.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = oCnn.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    ''' <summary>
    ''' As with ProveedorDeDatos, only Data Source survives in the rebuilt string.
    ''' </summary>
    Public Property DireccionDatos() As String
        Get
            DireccionDatos = lcl_DireccionDatos
        End Get
        Set(ByVal value As String)
            lcl_DireccionDatos = value
            Dim oCnn As New System.Data.OleDb.OleDbConnectionStringBuilder
            oCnn.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = oCnn.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    ''' <summary>
    ''' The value is appended raw to the connection string the next time EjecutaQry or
    ''' RecargaDatosTabla runs, and then cleared, so it takes effect once and must carry its own
    ''' leading separator.
    ''' </summary>
    Public Property ParametrosConexion() As String
        Get
            ParametrosConexion = lcl_ParametrosConexion
        End Get
        Set(ByVal value As String)
            lcl_ParametrosConexion = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the number of matching rows and loads the first one's fields without moving
    ''' lcl_Indice, so a later MoveNext counts from the old position. Quotes are doubled, so O'Brien
    ''' becomes 'O''Brien' inside the filter.
    ''' </summary>
    Public Function Buscar(ByVal sValorClave As String) As Integer
        Dim oItems() As DataRow = Datos.Select("KOSU = '" & Replace(sValorClave, "'", "''") & "'")
        Buscar = oItems.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(oItems(0)))
        End If
    End Function

    Public Function Buscar(ByVal sValorClave As String, ByVal sCampo As String) As Integer
        ' The column name is wrapped in brackets so that names with spaces or reserved words still
        ' parse in the filter expression.
        Dim oItems() As DataRow = Datos.Select("[" & sCampo & "] = '" & Replace(sValorClave, "'", "''") & "'")
        Buscar = oItems.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(oItems(0)))
        End If
    End Function

    Public Function Buscar(ByVal iValorClave As Integer, ByVal sCampo As String) As Integer
        ' An integer adds no separator to the filter text; Buscar(42, "X") filters on [X] = 42.
        Dim oItems() As DataRow = Datos.Select("[" & sCampo & "] = " & iValorClave)
        Buscar = oItems.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(oItems(0)))
        End If
    End Function

    Public Function Buscar(ByVal lValorClave As Long, ByVal sCampo As String) As Integer
        Dim oItems() As DataRow = Datos.Select("[" & sCampo & "] = " & lValorClave)
        Buscar = oItems.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(oItems(0)))
        End If
    End Function

    Public Function Buscar(ByVal dValorClave As Double, ByVal sCampo As String) As Integer
        ' The double goes through CorrigeDecimal because the filter syntax needs a dot; 2,5 under
        ' a comma culture becomes [X] = 2.5.
        Dim oItems() As DataRow = Datos.Select("[" & sCampo & "] = " & CorrigeDecimal(dValorClave))
        Buscar = oItems.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(oItems(0)))
        End If
    End Function

    ''' <summary>
    ''' Returns one more than the first column of the last row, which must convert to a number; a
    ''' last value of 7 gives 8, and an empty table gives 0.
    ''' </summary>
    Private Function NuevoIndice() As Integer
        NuevoIndice = 0
        If Datos.Rows.Count = 0 Then
            NuevoIndice = 0
        Else
            NuevoIndice = Datos.Rows(Datos.Rows.Count - 1).Item(0) + 1
        End If
    End Function

    ''' <summary>
    ''' Maps Nothing to "", so no parameter is added with a Nothing value, which SqlClient would
    ''' treat as not supplied.
    ''' </summary>
    Private Function ValorTexto(ByVal vValor As String) As String
        If vValor Is Nothing Then
            ValorTexto = ""
        Else
            ValorTexto = vValor
        End If
    End Function

    ''' <summary>
    ''' Agregar and Guardar share these parameters, so each name must match a placeholder in both
    ''' statements. AddWithValue infers the SQL type from the value: NVarChar for the strings and
    ''' Float for IVADIFSU.
    ''' </summary>
    Private Sub AgregaParametros(ByVal oComando As SqlClient.SqlCommand)
        With oComando.Parameters
            .AddWithValue("@EMPRESA", ValorTexto(lcl_EMPRESA))
            .AddWithValue("@KOSU", ValorTexto(lcl_KOSU))
            .AddWithValue("@KOFUSU", ValorTexto(lcl_KOFUSU))
            .AddWithValue("@NOKOSU", ValorTexto(lcl_NOKOSU))
            .AddWithValue("@CISU", ValorTexto(lcl_CISU))
            .AddWithValue("@CMSU", ValorTexto(lcl_CMSU))
            .AddWithValue("@DISU", ValorTexto(lcl_DISU))
            .AddWithValue("@FOSU", ValorTexto(lcl_FOSU))
            .AddWithValue("@IVADIFSU", lcl_IVADIFSU)
            .AddWithValue("@DEPARTAME", ValorTexto(lcl_DEPARTAME))
            .AddWithValue("@PROVINCIA", ValorTexto(lcl_PROVINCIA))
            .AddWithValue("@DISTRITO", ValorTexto(lcl_DISTRITO))
            .AddWithValue("@URBANIZ", ValorTexto(lcl_URBANIZ))
            .AddWithValue("@CODUBIGEO", ValorTexto(lcl_CODUBIGEO))
            .AddWithValue("@DTSU", ValorTexto(lcl_DTSU))
            .AddWithValue("@URSU", ValorTexto(lcl_URSU))
        End With
    End Sub

    Public Function Agregar() As Integer
        ' Sequence: open, run the insert with the current fields, close, then bring Datos up to
        ' date. The return value is the number of rows the server inserted, or 0 after an error.
        oCon.Open()
        ' The adapter only holds the command; it never fills or updates a table here.
        Dim oDat As New SqlClient.SqlDataAdapter("", oCon)
        With oDat
            .InsertCommand = New SqlClient.SqlCommand("INSERT INTO TABSU (EMPRESA,KOSU,KOFUSU,NOKOSU,CISU,CMSU,DISU,FOSU,IVADIFSU,DEPARTAME,PROVINCIA,DISTRITO,URBANIZ,CODUBIGEO,DTSU,URSU)VALUES(@EMPRESA,@KOSU,@KOFUSU,@NOKOSU,@CISU,@CMSU,@DISU,@FOSU,@IVADIFSU,@DEPARTAME,@PROVINCIA,@DISTRITO,@URBANIZ,@CODUBIGEO,@DTSU,@URSU)", oCon)
            Call AgregaParametros(.InsertCommand)
            Try
                Agregar = .InsertCommand.ExecuteNonQuery
            Catch ex As Exception
                MsgBox(ex.Message)
                Agregar = 0
            End Try
        End With
        oDat.Dispose()
        oCon.Close()
        ' An empty Datos is reloaded from the server whatever the insert returned, and MoveFirst
        ' then loads row 0 and sets both flags to False.
        If Datos.Rows.Count = 0 Then
            Call RecargaDatosTabla()
            Call MoveFirst()
        ElseIf Agregar > 0 Then
            ' A row the server took is appended locally so the grid matches the server without a
            ' round trip.
            Dim oFila As DataRow = Datos.NewRow()
            With oFila
                .BeginEdit()
                oFila("EMPRESA") = lcl_EMPRESA
                oFila("KOSU") = lcl_KOSU
                oFila("KOFUSU") = lcl_KOFUSU
                oFila("NOKOSU") = lcl_NOKOSU
                oFila("CISU") = lcl_CISU
                oFila("CMSU") = lcl_CMSU
                oFila("DISU") = lcl_DISU
                oFila("FOSU") = lcl_FOSU
                oFila("IVADIFSU") = lcl_IVADIFSU
                oFila("DEPARTAME") = lcl_DEPARTAME
                oFila("PROVINCIA") = lcl_PROVINCIA
                oFila("DISTRITO") = lcl_DISTRITO
                oFila("URBANIZ") = lcl_URBANIZ
                oFila("CODUBIGEO") = lcl_CODUBIGEO
                oFila("DTSU") = lcl_DTSU
                oFila("URSU") = lcl_URSU

                .EndEdit()
            End With
            Datos.Rows.Add(oFila)
            lcl_Nuevo = False
        End If
    End Function

    Public Function Guardar() As Integer
        oCon.Open()
        Dim dr() As DataRow
        Dim oDat As New SqlClient.SqlDataAdapter("", oCon)
        With oDat
            .UpdateCommand = New SqlClient.SqlCommand("UPDATE TABSU SET TABSU.EMPRESA = @EMPRESA, TABSU.KOSU = @KOSU, TABSU.KOFUSU = @KOFUSU, TABSU.NOKOSU = @NOKOSU, TABSU.CISU = @CISU, TABSU.CMSU = @CMSU, TABSU.DISU = @DISU, TABSU.FOSU = @FOSU, TABSU.IVADIFSU = @IVADIFSU, TABSU.DEPARTAME = @DEPARTAME, TABSU.PROVINCIA = @PROVINCIA, TABSU.DISTRITO = @DISTRITO, TABSU.URBANIZ = @URBANIZ, TABSU.CODUBIGEO = @CODUBIGEO, TABSU.DTSU = @DTSU, TABSU.URSU = @URSU WHERE TABSU.KOSU = @KOSU", oCon)
            Call AgregaParametros(.UpdateCommand)
            Try
                ' Returns the number of rows the server updated, or 0 after an error, and only a
                ' nonzero result is applied locally.
                Guardar = .UpdateCommand.ExecuteNonQuery
            Catch ex As Exception
                MsgBox(ex.Message)
                Guardar = 0
            End Try
        End With
        oDat.Dispose()
        oCon.Close()
        ' When the server updated the row, the local copy is updated to match and then
        ' AcceptChanges is called, so the row is not left marked as modified.
        dr = Datos.Select("KOSU = '" & Replace(lcl_KOSU, "'", "''") & "'")
        ' Nothing is changed locally when the server updated no row or when no cached row has this
        ' KOSU.
        If Guardar = 0 Or dr.Length = 0 Then Exit Function
        dr(0).BeginEdit()
        dr(0)("EMPRESA") = lcl_EMPRESA
        dr(0)("KOSU") = lcl_KOSU
        dr(0)("KOFUSU") = lcl_KOFUSU
        dr(0)("NOKOSU") = lcl_NOKOSU
        dr(0)("CISU") = lcl_CISU
        dr(0)("CMSU") = lcl_CMSU
        dr(0)("DISU") = lcl_DISU
        dr(0)("FOSU") = lcl_FOSU
        dr(0)("IVADIFSU") = lcl_IVADIFSU
        dr(0)("DEPARTAME") = lcl_DEPARTAME
        dr(0)("PROVINCIA") = lcl_PROVINCIA
        dr(0)("DISTRITO") = lcl_DISTRITO
        dr(0)("URBANIZ") = lcl_URBANIZ
        dr(0)("CODUBIGEO") = lcl_CODUBIGEO
        dr(0)("DTSU") = lcl_DTSU
        dr(0)("URSU") = lcl_URSU

        dr(0).EndEdit()
        dr(0).AcceptChanges()
    End Function

    ''' <summary>
    ''' Deletes by KOSU on the server and, when it did, removes the matching local row. lcl_Indice
    ''' is not adjusted, so call a Move method afterwards to reload the fields.
    ''' </summary>
    Public Function Eliminar() As Integer
        ' The row removed is the one whose KOSU matches the current field, not necessarily the row
        ' at lcl_Indice.
        oCon.Open()
        Dim dr() As DataRow
        Dim oDat As New SqlClient.SqlDataAdapter("", oCon)
        With oDat
            .DeleteCommand = New SqlClient.SqlCommand("DELETE FROM TABSU WHERE KOSU = @KOSU", oCon)
            .DeleteCommand.Parameters.AddWithValue("@KOSU", ValorTexto(lcl_KOSU))
            Try
                Eliminar = .DeleteCommand.ExecuteNonQuery
            Catch ex As Exception
                MsgBox(ex.Message)
                Eliminar = 0
            End Try
            ' The local row is looked up after the server call and removed only when the server
            ' reports at least one deleted row.
            dr = Datos.Select("KOSU = '" & Replace(lcl_KOSU, "'", "''") & "'")
            If Eliminar > 0 And dr.Length > 0 Then Datos.Rows.Remove(dr(0))
        End With
        oDat.Dispose()
        oCon.Close()
    End Function

    ''' <summary>
    ''' Runs any SQL text over oCon. A select replaces the rows of Datos and returns the number of
    ''' rows loaded; the other statements return the rows affected. Any error leaves the result at
    ''' 0.
    ''' </summary>
    Public Function EjecutaQry(ByVal StringQry As String) As Integer
        EjecutaQry = 0
        ' The one-shot suffix from ParametrosConexion is appended and cleared before opening, as
        ' RecargaDatosTabla also does.
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString &= lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        oCon.Open()
        Dim oParam As SqlClient.SqlParameter
        Dim oDat As New SqlClient.SqlDataAdapter("", oCon)
        ' The adapter built with "" already owns a SelectCommand, so the stored parameters are
        ' attached to that command.
        For Each oParam In lcl_Parametros
            oDat.SelectCommand.Parameters.Add(oParam)
        Next
        ' The statement kind comes from its first six characters, lowercased. "SELECT * ..." is
        ' routed as a select, while text with leading spaces or starting with another word matches
        ' no case and returns 0 after only opening and closing the connection.
        Select Case LCase(Left(StringQry, 6))
            Case "select"
                oDat.SelectCommand.CommandText = StringQry
                ' Rows.Clear keeps the columns. This path does not update lcl_CantidadRegistros or
                ' lcl_Indice, so call CuentaRegistros and a Move method afterwards.
                Datos.Rows.Clear()
                Try
                    EjecutaQry = oDat.Fill(Datos)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "insert"
                oDat.InsertCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    EjecutaQry = oDat.InsertCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "update"
                oDat.UpdateCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    EjecutaQry = oDat.UpdateCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "delete"
                oDat.DeleteCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    EjecutaQry = oDat.DeleteCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
        End Select
        ' The parameters are released, so a later call can attach them again.
        oDat.SelectCommand.Parameters.Clear()
        oDat.Dispose()
        oCon.Close()
    End Function

    ''' <summary>
    ''' The fallback string is built from the provider and data source fields, and it is used only
    ''' when the configuration gave an empty string.
    ''' </summary>
    Public Sub New()
        With New System.Data.OleDb.OleDbConnectionStringBuilder
            .DataSource = lcl_DireccionDatos
            .Provider = lcl_ProveedorDeDatos

            If lcl_ConnectionString = "" Then
                lcl_ConnectionString = .ConnectionString
            End If
        End With

        oCon.ConnectionString = lcl_ConnectionString
    End Sub

    ''' <summary>
    ''' Fills Datos from the server, applying the one-shot ParametrosConexion suffix first, and
    ''' records the row count in lcl_CantidadRegistros.
    ''' </summary>
    Public Sub RecargaDatosTabla()
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString &= lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        ' Rows whose KOSU is 'VC' are excluded from the cache, so Buscar and the Move methods
        ' never reach them.
        Dim oDat As New SqlClient.SqlDataAdapter("SELECT * FROM TABSU WHERE KOSU != 'VC'", oCon)
        ' Clear removes the rows but keeps the columns, and Fill opens and closes oCon by itself
        ' when it finds it closed.
        Datos.Clear()
        lcl_CantidadRegistros = oDat.Fill(Datos)
        oDat.Dispose()
        oCon.Close()
        ' The index points at row 0, but the fields are not loaded here, so follow with MoveFirst
        ' or set Indice before reading the properties.
        If Datos.Rows.Count > 0 Then
            lcl_Indice = 0
        Else
            lcl_Indice = -1
        End If
    End Sub

    ''' <summary>
    ''' Brings the snapshot count back in line with Datos, for example after a select through
    ''' EjecutaQry.
    ''' </summary>
    Public Sub CuentaRegistros()
        lcl_CantidadRegistros = Datos.Rows.Count
    End Sub

    ''' <summary>
    ''' Replaces the culture's decimal separator with a dot for use in filter expressions; "3,75"
    ''' under a comma culture becomes "3.75", and text under a dot culture passes through unchanged.
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As String) As String
        CorrigeDecimal = ""
        Dim Decimal_Separator As String = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If Decimal_Separator <> "." Then
            CorrigeDecimal = Replace(vOriginal, Decimal_Separator, ".")
        Else
            CorrigeDecimal = vOriginal
        End If
    End Function
    Private Function CorrigeDecimal(ByVal vOriginal As Single) As String
        CorrigeDecimal = ""
        Dim Decimal_Separator As String = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If Decimal_Separator <> "." Then
            ' The implicit conversion to String uses the current culture, so the separator it
            ' writes is the one that the Replace on the next line removes.
            CorrigeDecimal = vOriginal
            CorrigeDecimal = Replace(CorrigeDecimal, Decimal_Separator, ".")
        Else
            CorrigeDecimal = vOriginal
        End If
    End Function
    Private Function CorrigeDecimal(ByVal vOriginal As Double) As String
        CorrigeDecimal = ""
        Dim Decimal_Separator As String = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If Decimal_Separator <> "." Then
            ' Same steps as the Single overload: 1234,5 is written with a comma, then returned as
            ' "1234.5".
            CorrigeDecimal = vOriginal
            CorrigeDecimal = Replace(CorrigeDecimal, Decimal_Separator, ".")
        Else
            CorrigeDecimal = vOriginal
        End If
    End Function
End Class
