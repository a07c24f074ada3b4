Imports System.IO

''' <summary>Carga el icono de aplicación extrayendo con ExtractAssociatedIcon si el archivo .ico
''' no existe físicamente (permite ejecutar directamente desde el compilador sin carpeta ico/).</summary>
Public Module IconosApp
    ''' <summary>
    ''' The icon is cached for the process lifetime, and every form shares the same Icon instance.
    ''' </summary>
    Private cacheIcono As Icon

    Public Function IconoApp() As Icon
        ' If every source fails, the cache stays Nothing and the whole search runs again on the
        ' next call.
        If cacheIcono IsNot Nothing Then Return cacheIcono
        Dim baseDir As String = Application.StartupPath
        ' Orden de búsqueda: ico/QuadaLin.ico => QuadaLin.ico => extraer del ejecutable
        Dim candidatos() As String = {
            Path.Combine(baseDir, "ico\QuadaLin.ico"),
            Path.Combine(baseDir, "QuadaLin.ico")
        }
        For Each rutaIcono In candidatos
            Try
                If File.Exists(rutaIcono) Then
                    cacheIcono = New Icon(rutaIcono)
                    Return cacheIcono
                End If
            Catch
                ' Archivo corrupto: seguir con el siguiente candidato
            End Try
        Next
        ' Extraer icono incrustado en el ejecutable
        Try
            cacheIcono = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try
        Return cacheIcono
    End Function

    ''' <summary>Aplica el icono a un formulario si se pudo cargar</summary>
    Public Sub AplicarIcono(f As Form)
        Try
            Dim ic As Icon = IconoApp()
            ' When nothing loads, the form keeps its default icon.
            If ic IsNot Nothing Then f.Icon = ic
        Catch
        End Try
    End Sub
End Module
