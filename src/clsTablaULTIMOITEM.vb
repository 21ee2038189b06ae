Imports System.Data.SqlClient

Public Class clsTablaULTIMOITEM
    Private lcl_ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("clsTablaULTIMOITEM").ConnectionString
    Private lcl_Tabla As String = "QUERY"
    Private lcl_DireccionDatos As String = ""
    Private lcl_ParametrosConexion As String
    Private lcl_ProveedorDeDatos As String = ""
    Private lcl_Indice As Integer = -1
    Private lcl_CantidadRegistros As Integer
    Private lcl_BOF As Boolean
    Private lcl_EOF As Boolean
    Public Property Parametros() As Collection
        Get
            Return lcl_Parametros
        End Get
        Set(ByVal value As Collection)
            lcl_Parametros = value
        End Set
    End Property
    Private lcl_Parametros As New Collection
    Private lcl_CampoClave As String = "KOPRCT"

    Private lcl_KOPRCT As String
    Private lcl_NOKOPR As String
    Private lcl_STFI1 As Double
    Private lcl_SULIDO As String

    Public Datos As New DataTable
    ' variable de connexión
    Public oCon As New SqlConnection

    Private lcl_Nuevo As Boolean = False
    Public Property Nuevo() As Boolean
        Get
            Return lcl_Nuevo
        End Get
        Set(ByVal value As Boolean)
            lcl_Nuevo = value
        End Set
    End Property
    ' indica que se agregará un nuevo registro

    Public Sub NuevoRegistro()
        ' Guardar does not read this flag and always runs an UPDATE.
        lcl_Nuevo = True
        Call LimpiaDatos()
    End Sub

    Public Sub Cancelar()
        lcl_Nuevo = False
        Call LimpiaDatos()
        Call CargaDatos(lcl_Indice)

    End Sub



    Public ReadOnly Property Count() As Integer
        Get
            Return Datos.Rows.Count
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            Return lcl_BOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            Return lcl_EOF
        End Get
    End Property

    Public Property Indice() As Integer
        Get
            Return lcl_Indice
        End Get
        Set(ByVal Value As Integer)
            ' CantidadRegistros is set only by RecargaDatosTabla and CuentaRegistros, not by
            ' EjecutaQry, so after a free query this limit can be stale.
            If Value > lcl_CantidadRegistros Then Exit Property
            lcl_Indice = Value
            Call CargaDatos(Value)

        End Set
    End Property
    ' toma el valor de la clave y carga los datos en las propiedades

    Public Sub CargaDatos(ByVal vIndice As Integer)
        Call LimpiaDatos()
        If Datos.Rows.Count = 0 Or vIndice >= Datos.Rows.Count Or vIndice < 0 Then Exit Sub

        ' Each field is loaded only when its column exists, so a free query with other columns
        ' leaves it cleared. DBNull becomes "" for text and 0 for STFI1.
        If Datos.Columns.Contains("KOPRCT") Then lcl_KOPRCT = IIf(IsDBNull(Datos.Rows(vIndice).Item("KOPRCT")), "", Datos.Rows(vIndice).Item("KOPRCT"))
        If Datos.Columns.Contains("NOKOPR") Then lcl_NOKOPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("NOKOPR")), "", Datos.Rows(vIndice).Item("NOKOPR"))
        If Datos.Columns.Contains("STFI1") Then lcl_STFI1 = IIf(IsDBNull(Datos.Rows(vIndice).Item("STFI1")), 0, Datos.Rows(vIndice).Item("STFI1"))
        If Datos.Columns.Contains("SULIDO") Then lcl_SULIDO = IIf(IsDBNull(Datos.Rows(vIndice).Item("SULIDO")), "", Datos.Rows(vIndice).Item("SULIDO"))
    End Sub

    ''' <summary>
    ''' At the last row this sets EOF and keeps the index and loaded fields. An empty table gives
    ''' Count - 1 = -1, so EOF is set there too.
    ''' </summary>
    Public Sub MoveNext()

        ' avanza un registro
        If lcl_Indice >= Datos.Rows.Count - 1 Then
            lcl_BOF = False
            lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False
        lcl_EOF = False
        lcl_Indice = lcl_Indice + 1
        Call CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' At the first row, or with index -1, this sets BOF and leaves the loaded fields unchanged.
    ''' </summary>
    Public Sub MovePrevious()
        ' retroceder un registro
        If lcl_Indice <= 0 Then
            lcl_BOF = True
            lcl_EOF = False
            Exit Sub
        End If
        lcl_EOF = False
        lcl_BOF = False
        lcl_Indice = lcl_Indice - 1
        Call CargaDatos(lcl_Indice)
    End Sub

    Public Sub MoveLast()
        ' ir al último registro
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True
            lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False
        lcl_EOF = False
        '  indice = último elemento
        lcl_Indice = Datos.Rows.Count - 1
        Call CargaDatos(lcl_Indice)
    End Sub

    Public Sub MoveFirst()
        ' ir al primer registro
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True
            lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False
        lcl_EOF = False
        ' indice = primer elemento
        lcl_Indice = 0
        Call CargaDatos(lcl_Indice)

    End Sub

    Private Sub LimpiaDatos()

        lcl_KOPRCT = ""
        lcl_NOKOPR = ""
        lcl_STFI1 = 0
        lcl_SULIDO = ""

    End Sub

    Public Property KOPRCT() As String
        Get
            Return lcl_KOPRCT
        End Get
        Set(ByVal value As String)
            lcl_KOPRCT = value
        End Set
    End Property

    Public Property NOKOPR() As String
        Get
            Return lcl_NOKOPR
        End Get
        Set(ByVal value As String)
            lcl_NOKOPR = value
        End Set
    End Property

    Public Property STFI1() As Double
        Get
            Return lcl_STFI1
        End Get
        Set(ByVal value As Double)
            lcl_STFI1 = value
        End Set
    End Property

    Public Property SULIDO() As String
        Get
            Return lcl_SULIDO
        End Get
        Set(ByVal value As String)
            lcl_SULIDO = value
        End Set
    End Property

    Public ReadOnly Property CantidadRegistros() As Integer
        Get
            Return lcl_CantidadRegistros
        End Get
    End Property

    Public Property ConnectionString() As String
        Get
            Return lcl_ConnectionString
        End Get
        Set(ByVal Value As String)
            lcl_ConnectionString = Value
            ' The string is parsed only to pull out Provider and Data Source. When those keys are
            ' missing, both are left empty.
            Dim cb As New System.Data.OleDb.OleDbConnectionStringBuilder(Value)
            lcl_ProveedorDeDatos = cb.Provider
            lcl_DireccionDatos = cb.DataSource
            oCon.ConnectionString = Value
        End Set
    End Property


    Public ReadOnly Property Tabla() As String
        Get
            Return lcl_Tabla
        End Get
    End Property

    Public Property ProveedorDeDatos() As String
        Get
            Return lcl_ProveedorDeDatos
        End Get
        Set(ByVal Value As String)
            lcl_ProveedorDeDatos = Value
            ' This replaces the whole connection string with one holding only Data Source. Any user,
            ' password or database keys set earlier are lost. The provider is only kept in this
            ' property, since SqlConnection rejects a Provider key.
            Dim cb As New System.Data.OleDb.OleDbConnectionStringBuilder
            cb.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = cb.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    Public Property DireccionDatos() As String
        Get
            Return lcl_DireccionDatos
        End Get
        Set(ByVal Value As String)
            lcl_DireccionDatos = Value
            ' As with ProveedorDeDatos, only Data Source is kept in the rebuilt string.
            Dim cb As New System.Data.OleDb.OleDbConnectionStringBuilder
            cb.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = cb.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    Public Property ParametrosConexion() As String
        Get
            Return lcl_ParametrosConexion
        End Get
        Set(ByVal Value As String)
            lcl_ParametrosConexion = Value
        End Set
    End Property
    Public Function Buscar(ByVal sValorClave As String) As Integer
        ' buscar por el valor de la clave, devuelve los datos
        ' relativos a ella
        Dim vRegistrosHallados() As DataRow

        vRegistrosHallados = Datos.Select("KOPRCT = '" & Replace(sValorClave, "'", "''") & "'")
        ' Returns the number of matches and loads only the first one. The current index is not
        ' moved, and with no match the loaded fields stay as they were.
        Buscar = vRegistrosHallados.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(vRegistrosHallados(0)))

        End If

    End Function

    Public Function Buscar(ByVal sValorClave As String, ByVal sCampo As String) As Integer
        ' buscar por el valor de la clave, devuelve los datos
        ' relativos a ella
        Dim vRegistrosHallados() As DataRow

        ' The column name is wrapped in brackets so names with spaces can be used.
        vRegistrosHallados = Datos.Select("[" & sCampo & "] = '" & Replace(sValorClave, "'", "''") & "'")
        Buscar = vRegistrosHallados.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(vRegistrosHallados(0)))

        End If

    End Function


    Public Function Buscar(ByVal iValorClave As Integer, ByVal sCampo As String) As Integer
        ' buscar por el valor de la clave, devuelve los datos
        ' relativos a ella
        Dim vRegistrosHallados() As DataRow

        ' The number is placed without quotes, so the column must be numeric.
        vRegistrosHallados = Datos.Select("[" & sCampo & "] = " & iValorClave)
        Buscar = vRegistrosHallados.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(vRegistrosHallados(0)))

        End If

    End Function
    ' buscar y devolver el registro que se busca

    Public Function Buscar(ByVal lValorClave As Long, ByVal sCampo As String) As Integer
        ' buscar por el valor de la clave, devuelve los datos
        ' relativos a ella
        Dim vRegistrosHallados() As DataRow

        vRegistrosHallados = Datos.Select("[" & sCampo & "] = " & lValorClave)
        Buscar = vRegistrosHallados.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(vRegistrosHallados(0)))

        End If

    End Function
    ' buscar y devolver el registro que se busca

    Public Function Buscar(ByVal dValorClave As Double, ByVal sCampo As String) As Integer
        ' buscar por el valor de la clave, devuelve los datos
        ' relativos a ella
        Dim vRegistrosHallados() As DataRow

        ' Select reads number literals with a '.' separator, so the culture's separator is
        ' replaced first.
        vRegistrosHallados = Datos.Select("[" & sCampo & "] = " & CorrigeDecimal(dValorClave))
        Buscar = vRegistrosHallados.Count
        If Buscar > 0 Then
            Call CargaDatos(Datos.Rows.IndexOf(vRegistrosHallados(0)))

        End If

    End Function

    Private Function NuevoIndice() As Integer

        NuevoIndice = 0
        If Datos.Rows.Count = 0 Then
            NuevoIndice = 0
        Else
            ' The next id is the first column of the last row plus one, for example 41 becomes 42.
            ' This depends on row order, not on the largest value.
            NuevoIndice = Datos.Rows(Datos.Rows.Count - 1).Item(0) + 1
        End If

    End Function


    Public Function Guardar() As Integer
        ' agrega o actualiza un registro a la base de datos
        Dim oDat As SqlDataAdapter
        Dim oRegistro As DataRow()
        Dim i As Integer
        Dim oException As System.Exception

        oCon.Open()
        oDat = New SqlDataAdapter("", oCon)

        ' @KOPRCT is used both in SET and in WHERE, so this never changes the key. It finds the
        ' row by the current KOPRCT and rewrites the other three fields.
        oDat.UpdateCommand = New SqlCommand("UPDATE QUERY SET " & "QUERY.KOPRCT = @KOPRCT, " & "QUERY.NOKOPR = @NOKOPR, " & "QUERY.STFI1 = @STFI1, " & "QUERY.SULIDO = @SULIDO " &
            "WHERE QUERY.KOPRCT = @KOPRCT", oCon)
        oDat.UpdateCommand.Parameters.AddWithValue("@KOPRCT", If(lcl_KOPRCT, ""))
        oDat.UpdateCommand.Parameters.AddWithValue("@NOKOPR", If(lcl_NOKOPR, ""))
        oDat.UpdateCommand.Parameters.AddWithValue("@STFI1", lcl_STFI1)
        oDat.UpdateCommand.Parameters.AddWithValue("@SULIDO", If(lcl_SULIDO, ""))

        Try
            i = oDat.UpdateCommand.ExecuteNonQuery
        Catch oException
            MsgBox(oException.Message)
            i = 0
        End Try

        oDat.Dispose()
        oCon.Close()

        ' actualizar el datatable, si la base lo actualizó
        oRegistro = Datos.Select("KOPRCT = '" & Replace(lcl_KOPRCT, "'", "''") & "'")
        If i = 0 Or oRegistro.Length = 0 Then Return i

        oRegistro(0).BeginEdit()
        oRegistro(0).Item("KOPRCT") = lcl_KOPRCT
        oRegistro(0).Item("NOKOPR") = lcl_NOKOPR
        oRegistro(0).Item("STFI1") = lcl_STFI1
        oRegistro(0).Item("SULIDO") = lcl_SULIDO

        oRegistro(0).EndEdit()
        ' AcceptChanges marks the row Unchanged, so the edit is not seen as a pending change.
        oRegistro(0).AcceptChanges()

        Return i


    End Function

    Public Function Eliminar() As Integer
        ' eliminar el registro que se está visualizando
        Dim oDat As SqlDataAdapter
        Dim oRegistro() As DataRow
        Dim oException As System.Exception
        Dim i As Integer

        oCon.Open()
        oDat = New SqlDataAdapter("", oCon)


        oDat.DeleteCommand = New SqlCommand("DELETE FROM QUERY" & " WHERE KOPRCT = @KOPRCT", oCon)
        oDat.DeleteCommand.Parameters.AddWithValue("@KOPRCT", If(lcl_KOPRCT, ""))

        Try
            i = oDat.DeleteCommand.ExecuteNonQuery
        Catch oException
            MsgBox(oException.Message)
            i = 0
        End Try


        ' The local row is removed only when the DELETE removed it on the server.
        oRegistro = Datos.Select("KOPRCT = '" & Replace(lcl_KOPRCT, "'", "''") & "'")

        If i > 0 And oRegistro.Length > 0 Then Datos.Rows.Remove(oRegistro(0))


        oDat.Dispose()
        oCon.Close()

        Return i

    End Function

    Public Function EjecutaQry(ByVal StringQry As String) As Integer
        ' ejecuta una consulta directa rellenando el datatable
        ' se puede ejecutar todo lo que devuelva datos (select, exec procedure, etc.
        ' siempre y cuando se controlen los campos que se obtendrán, pues el datatable
        ' se actualizará con los devueltos
        Dim oDat As SqlDataAdapter
        Dim oParam As SqlParameter

        ' Errors are shown in a message box and not thrown, so a failure returns 0, the same as no
        ' rows.
        EjecutaQry = 0

        ' The extra connection parameters are appended once and then cleared, so a later call does
        ' not append them again. They are joined as raw text, so they must be complete
        ' "key=value;" pairs.
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString = lcl_ConnectionString & lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        oCon.Open()
        oDat = New SqlDataAdapter("", oCon)

        ' Parameters from the Parametros collection are attached only to the select command. The
        ' insert, update and delete commands below are new SqlCommands without them.
        For Each oParam In lcl_Parametros
            oDat.SelectCommand.Parameters.Add(oParam)
        Next

        ' The command kind comes only from the first six characters, lowercased. Text starting
        ' with anything else, even a leading space, runs nothing and returns 0.
        Select Case LCase(Left(StringQry, 6))
            Case "select"
                oDat.SelectCommand.CommandText = StringQry
                Datos.Rows.Clear()
                Try
                    EjecutaQry = oDat.Fill(Datos)
                Catch oException As System.Exception
                    MsgBox(oException.Message)
                End Try

            Case "insert"
                oDat.InsertCommand = New SqlCommand(StringQry, oCon)
                Try
                    EjecutaQry = oDat.InsertCommand.ExecuteNonQuery
                Catch oException As System.Exception
                    MsgBox(oException.Message)
                End Try

            Case "update"
                oDat.UpdateCommand = New SqlCommand(StringQry, oCon)
                Try
                    EjecutaQry = oDat.UpdateCommand.ExecuteNonQuery
                Catch oException As System.Exception
                    MsgBox(oException.Message)
                End Try
            Case "delete"
                oDat.DeleteCommand = New SqlCommand(StringQry, oCon)
                Try
                    EjecutaQry = oDat.DeleteCommand.ExecuteNonQuery
                Catch oException As System.Exception
                    MsgBox(oException.Message)
                End Try
        End Select
        ' The parameters are released, so a later call can attach them again.
        oDat.SelectCommand.Parameters.Clear()
        oDat.Dispose()
        oCon.Close()


    End Function

    Public Sub New()
        Dim oConstr As System.Data.OleDb.OleDbConnectionStringBuilder

        oConstr = New System.Data.OleDb.OleDbConnectionStringBuilder
        oConstr.DataSource = lcl_DireccionDatos
        oConstr.Provider = lcl_ProveedorDeDatos

        ' Field initializers run before this body, so the default string is kept. The builder
        ' result is used only when that string is empty.
        If lcl_ConnectionString = "" Then lcl_ConnectionString = oConstr.ConnectionString

        oCon.ConnectionString = lcl_ConnectionString


    End Sub
    ' recarga los datos de la tabla

    Public Sub RecargaDatosTabla()

        Dim oDat As SqlDataAdapter

        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString = lcl_ConnectionString & lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        ' Lists each product once for the branch in @Sucursal, taken from MAEDDO lines of type BLV
        ' or FCV with TIPR 'FPN'. FEEMLI must fall in the half-open range from @FechaInicial up
        ' to, but not including, @FechaFinal. Each line is joined to its MAEST stock row by
        ' EMPRESA, branch and product, and only rows whose STFI1 is 0 are kept. WITH (NOLOCK)
        ' reads MAEDDO without shared locks, so uncommitted lines can appear. The three parameters
        ' come from Parametros, as for EjecutaQry.
        oDat = New SqlDataAdapter("SELECT DISTINCT MAEDDO.KOPRCT, MAEDDO.NOKOPR, MAEST.STFI1, MAEDDO.SULIDO FROM MAEDDO WITH ( NOLOCK ) INNER JOIN MAEST ON MAEDDO.EMPRESA = MAEST.EMPRESA AND MAEDDO.SULIDO = MAEST.KOSU AND MAEDDO.KOPRCT = MAEST.KOPR WHERE (MAEDDO.SULIDO = @Sucursal ) AND (MAEDDO.TIDO IN ('BLV', 'FCV')) AND (MAEDDO.FEEMLI >= @FechaInicial) AND (MAEDDO.FEEMLI < @FechaFinal) AND (MAEST.STFI1 = 0)  AND MAEDDO.TIPR='FPN'", oCon)
        For Each oParam As SqlParameter In lcl_Parametros
            oDat.SelectCommand.Parameters.Add(oParam)
        Next

        Datos.Clear()
        ' Fill opens the closed connection itself and closes it again. It returns the number of
        ' rows added, which becomes CantidadRegistros.
        lcl_CantidadRegistros = oDat.Fill(Datos)

        oDat.SelectCommand.Parameters.Clear()
        oDat.Dispose()
        oCon.Close()
        ' After a reload, the index points at the first row, or at -1 when nothing was found.
        If Datos.Rows.Count > 0 Then
            lcl_Indice = 0
        Else
            lcl_Indice = -1
        End If

    End Sub
    Sub CuentaRegistros()

        lcl_CantidadRegistros = Datos.Rows.Count()

    End Sub




    ''' <summary>
    ''' Turns a number into text with '.' as the decimal separator. For example, with a "," culture,
    ''' 3.5 becomes "3,5" and then "3.5".
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As String) As String


        Dim miSeparadorDecimal As String
        Dim vCorregido As String = ""

        miSeparadorDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator

        If Not miSeparadorDecimal = "." Then
            vCorregido = Replace(vOriginal, miSeparadorDecimal, ".")
        Else
            vCorregido = vOriginal
        End If


        Return vCorregido
    End Function

    Private Function CorrigeDecimal(ByVal vOriginal As Single) As String


        Dim miSeparadorDecimal As String
        Dim vCorregido As String = ""

        miSeparadorDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator

        If Not miSeparadorDecimal = "." Then
            vCorregido = vOriginal
            vCorregido = Replace(vCorregido, miSeparadorDecimal, ".")
        Else
            vCorregido = vOriginal
        End If


        Return vCorregido
    End Function

    Private Function CorrigeDecimal(ByVal vOriginal As Double) As String


        Dim miSeparadorDecimal As String
        Dim vCorregido As String = ""

        miSeparadorDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator

        If Not miSeparadorDecimal = "." Then
            vCorregido = vOriginal
            vCorregido = Replace(vCorregido, miSeparadorDecimal, ".")
        Else
            vCorregido = vOriginal
        End If


        Return vCorregido
    End Function


End Class
