Imports System.Drawing.Imaging
Imports System.IO

''' <summary>Reproduce GIFs animados en un PictureBox respetando el timing de cada frame.
''' Un PictureBox normal solo muestra el primer cuadro: hay que animarlo manualmente.</summary>
Public Class GifAnimado
    Implements IDisposable

    ''' <summary>
    ''' new Bitmap(ruta) keeps the file open until this object is disposed. That is why img lives in
    ''' a field rather than a local.
    ''' </summary>
    Private img As Bitmap
    Private marcos As New List(Of Bitmap)
    Private duraciones As New List(Of Integer)
    ''' <summary>
    ''' marcoActual always indexes marcos. tiempoAcumulado is the stopwatch reading, in ms, at the
    ''' last frame change.
    ''' </summary>
    Private marcoActual As Integer = 0
    Private tiempoAcumulado As Long = 0
    Private reloj As Stopwatch

    Private _ancho As Integer
    Private _alto As Integer
    Private _cargado As Boolean = False

    ' Exponer dimensiones originales del GIF para dimensionar el PictureBox
    Public ReadOnly Property Ancho As Integer
        Get
            Return _ancho
        End Get
    End Property
    Public ReadOnly Property Alto As Integer
        Get
            Return _alto
        End Get
    End Property
    Public ReadOnly Property Cargado As Boolean
        Get
            Return _cargado
        End Get
    End Property

    ''' <summary>
    ''' Any failure leaves Cargado False, and CuadroActual then returns Nothing. A missing file
    ''' exits without an exception.
    ''' </summary>
    Public Sub New(ruta As String)
        Try
            If Not File.Exists(ruta) Then Exit Sub

            img = New Bitmap(ruta)
            ' Extraer todos los frames del GIF como bitmaps independientes
            Dim fd As New FrameDimension(img.FrameDimensionsList(0))
            Dim numFrames As Integer = img.GetFrameCount(fd)
            If numFrames <= 0 Then Exit Sub
            For i As Integer = 0 To numFrames - 1
                ' SelectActiveFrame changes which frame img exposes, so each frame is copied
                ' before the next is selected.
                img.SelectActiveFrame(fd, i)
                ' Copiar frame a un bitmap propio (el GDI lo reutiliza)
                Dim marco As New Bitmap(img.Width, img.Height, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(marco)
                    ' Clearing to transparent keeps pixels the frame does not draw from showing
                    ' garbage.
                    g.Clear(Color.Transparent)
                    g.DrawImageUnscaled(img, 0, 0)
                End Using
                marcos.Add(marco)
            Next

            ' Leer duraciones del GIF (en centésimas de segundo) => ms
            Dim durs() As Integer = LeerDuraciones(img)
            For Each d As Integer In durs
                ' Example: a delay of 0 becomes 60 ms and a delay of 4 becomes 40 ms. A delay of 1
                ' still gives 10 ms, because only zero or negative values are replaced.
                duraciones.Add(If(d <= 0, 6, d) * 10) ' Mínimo 60 ms si el GIF indica 0
            Next
            _ancho = img.Width
            _alto = img.Height
            ' The stopwatch exists only after a successful load. CuadroActual relies on the
            ' _cargado check before touching it.
            reloj = Stopwatch.StartNew()
            _cargado = True
        Catch
            ' GIF corrupto o no disponible: _cargado se queda en False
        End Try
    End Sub

    Private Shared Function LeerDuraciones(im As Image) As Integer()
        ' Tag 0x5100 (FrameDelay): array de n marcos, cada uno es un entero de 4 bytes en centésimas (1/100 s)
        Try
            ' A GIF without the tag makes GetPropertyItem throw, and the result is empty. A
            ' trailing chunk shorter than 4 bytes also throws and empties the whole result.
            ' Example: 12 bytes give 3 delays.
            Dim raw() As Byte = im.GetPropertyItem(&H5100).Value
            Dim lista As New List(Of Integer)
            For i As Integer = 0 To raw.Length - 1 Step 4
                lista.Add(BitConverter.ToInt32(raw, i))
            Next
            Return lista.ToArray()
        Catch
            Return New Integer() {}
        End Try
    End Function

    ''' <summary>Devuelve el cuadro actual avanzando según el tiempo transcurrido desde la última llamada</summary>
    Public Function CuadroActual() As Bitmap
        If Not _cargado OrElse marcos.Count = 0 Then Return Nothing
        If marcos.Count > 1 Then
            ' Frames beyond the delay list use 60 ms.
            Dim dur As Integer = 60
            If marcoActual < duraciones.Count Then dur = duraciones(marcoActual)
            ' At most one frame advances per call, and the overshoot is dropped. If calls come
            ' slower than the delays, the animation slows down instead of skipping frames.
            If reloj.ElapsedMilliseconds - tiempoAcumulado >= dur Then
                tiempoAcumulado = reloj.ElapsedMilliseconds
                marcoActual = (marcoActual + 1) Mod marcos.Count
            End If
        End If
        ' The returned bitmap is owned by this object and is freed in Dispose, so callers must not
        ' dispose it.
        Return marcos(marcoActual)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each b As Bitmap In marcos
            Try : b.Dispose() : Catch : End Try
        Next
        Try
            If img IsNot Nothing Then img.Dispose()
        Catch
        End Try
    End Sub
End Class
