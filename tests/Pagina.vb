Imports System.Diagnostics
Imports System.IO
Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Arranca la pagina como lo hace start.sh (nginx y fastcgi-mono-server4 en 127.0.0.1:8181) y la detiene al final.
''' </summary>
Public Class Servidor
    Implements IDisposable
    Public Shared ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Public Const Url As String = "http://127.0.0.1:8181/doc_quienPaga.aspx"
    Private ReadOnly m_prc As Process

    Public Sub New()
        Dim psi As New ProcessStartInfo("bash", Path.Combine(Raiz, "start.sh"))
        psi.Environment("PORT") = "8181"
        psi.Environment("FCGI_PORT") = "9181"
        m_prc = Process.Start(psi)
        Using cli As New HttpClient
            For int_i As Integer = 1 To 240
                Try
                    If cli.GetAsync(Url).Result.IsSuccessStatusCode Then Exit Sub
                Catch
                End Try
                Threading.Thread.Sleep(500)
            Next
        End Using
        Throw New Exception("la pagina no arranco")
    End Sub

    ''' <summary>
    ''' Base de datos nueva desde src/App_Data/samm.sql; p_str_sql se ejecuta despues.
    ''' </summary>
    Public Shared Sub Reiniciar(Optional ByVal p_str_sql As String = "")
        Dim str_db As String = Path.Combine(Raiz, "src/App_Data/samm.db")
        File.Delete(str_db)
        Dim prc As Process = Process.Start(New ProcessStartInfo("sqlite3", str_db) With {.RedirectStandardInput = True})
        prc.StandardInput.Write(File.ReadAllText(Path.Combine(Raiz, "src/App_Data/samm.sql")) & p_str_sql)
        prc.StandardInput.Close()
        prc.WaitForExit()
    End Sub

    ''' <summary>
    ''' Lo que sqlite3 responde a la consulta sobre la base de datos de la pagina.
    ''' </summary>
    Public Shared Function Consultar(ByVal p_str_sql As String) As String
        Dim prc As Process = Process.Start(New ProcessStartInfo("sqlite3", {Path.Combine(Raiz, "src/App_Data/samm.db"), p_str_sql}) With {.RedirectStandardOutput = True})
        Dim str_salida As String = prc.StandardOutput.ReadToEnd().Trim()
        prc.WaitForExit()
        Return str_salida
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_prc.Kill(True)
    End Sub
End Class

''' <summary>
''' Un navegador sencillo: abre la pagina y envia el formulario con sus campos ocultos, como lo haria el navegador.
''' </summary>
Public Class Pagina
    Private ReadOnly m_cli As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Private m_str_url As String
    Public Html As String
    Public Campos As Dictionary(Of String, String)

    Public Sub New(ByVal p_str_consulta As String)
        m_str_url = Servidor.Url & p_str_consulta
        Leer(m_cli.GetAsync(m_str_url).Result)
    End Sub

    Private Sub Leer(ByVal p_rsp As HttpResponseMessage)
        Html = p_rsp.Content.ReadAsStringAsync().Result
        Assert.True(p_rsp.IsSuccessStatusCode, Html)
        Campos = New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim str_nombre As String = Atributo(m.Value, "name")
            If str_nombre Is Nothing OrElse m.Value.Contains("disabled=") OrElse m.Value.Contains("type=""image""") Then Continue For
            If (m.Value.Contains("type=""checkbox""") OrElse m.Value.Contains("type=""radio""")) AndAlso Not m.Value.Contains("checked=") Then Continue For
            Campos(str_nombre) = If(Atributo(m.Value, "value"), "on")
        Next
        For Each m As Match In Regex.Matches(Html, "<select name=""([^""]*)""([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            If m.Groups(2).Value.Contains("disabled=") Then Continue For
            Dim mSel As Match = Regex.Match(m.Groups(3).Value, "<option selected=""selected"" value=""([^""]*)""|<option value=""([^""]*)""")
            Campos(WebUtility.HtmlDecode(m.Groups(1).Value)) = mSel.Groups(1).Value & mSel.Groups(2).Value
        Next
    End Sub

    Public Shared Function Atributo(ByVal p_str_etiqueta As String, ByVal p_str_nombre As String) As String
        Dim m As Match = Regex.Match(p_str_etiqueta, " " & p_str_nombre & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>
    ''' Envia el formulario: p_str_objetivo es el control que hace el postback, o el boton de imagen que se pulsa si termina en ".".
    ''' p_strV_cambios son pares nombre, valor (un valor Nothing quita el campo).
    ''' </summary>
    Public Sub Enviar(ByVal p_str_objetivo As String, ByVal ParamArray p_strV_cambios() As String)
        Dim dic As New Dictionary(Of String, String)(Campos)
        For int_i As Integer = 0 To p_strV_cambios.Length - 1 Step 2
            dic(p_strV_cambios(int_i)) = p_strV_cambios(int_i + 1)
            If p_strV_cambios(int_i + 1) Is Nothing Then dic.Remove(p_strV_cambios(int_i))
        Next
        If p_str_objetivo.EndsWith(".") Then
            dic(p_str_objetivo & "x") = "5"
            dic(p_str_objetivo & "y") = "5"
        Else
            dic("__EVENTTARGET") = p_str_objetivo
        End If
        Leer(m_cli.PostAsync(m_str_url, New FormUrlEncodedContent(dic)).Result)
    End Sub

    ''' <summary>
    ''' La etiqueta input del campo de la fila n de la grilla de porcentajes (n desde 0), o Nothing si no se muestra.
    ''' </summary>
    Public Function Caja(ByVal p_int_fila As Integer, ByVal p_str_id As String) As String
        Return Etiqueta(Fila(p_int_fila) & p_str_id)
    End Function

    ''' <summary>
    ''' La etiqueta input o select con ese nombre, o Nothing si no se muestra.
    ''' </summary>
    Public Function Etiqueta(ByVal p_str_nombre As String) As String
        Dim m As Match = Regex.Match(Html, "<(input|select) [^>]*name=""" & Regex.Escape(p_str_nombre) & """[^>]*>")
        Return If(m.Success, m.Value, Nothing)
    End Function

    Public Function Valor(ByVal p_int_fila As Integer, ByVal p_str_id As String) As String
        Return Atributo(Caja(p_int_fila, p_str_id), "value")
    End Function

    Public Shared Function Fila(ByVal p_int_fila As Integer) As String
        Return "grd_porcentaje$ctl" & (p_int_fila + 2).ToString("00") & "$"
    End Function

    ''' <summary>
    ''' El texto del span con ese id.
    ''' </summary>
    Public Function Texto(ByVal p_str_id As String) As String
        Return Regex.Match(Html, "<span id=""" & p_str_id & """[^>]*>(.*?)</span>", RegexOptions.Singleline).Groups(1).Value
    End Function

    Public Function Filas() As Integer
        Return Regex.Matches(Html, "_lbl_id_item""").Count
    End Function
End Class
