Imports System.Drawing
Imports System.IO
Imports System.Threading.Tasks
Imports MIVETIA.Base
Imports MIVETIA.MaxxClient.Document

''' <summary>
''' Holds the raw image bytes and the pixel size read once when the model is built. Zoom is kept
''' between 0.1 and 2. While fit mode is on, every change of the container size fits the image
''' again.
''' </summary>
Public Class ImageViewModel
    Inherits DocumentContentViewModelBase

#Region "Private Members"

    Private _ImageContent As Byte()
    Private _IsFitImage As Boolean = True
    Private _ZoomInCommand As New Command(Sub()
                                              ' Each step adds 0.05. The setter clamps the result,
                                              ' so at 2 this command changes nothing.
                                              ZoomFactor += 0.05
                                          End Sub)

    Private _ZoomOutCommand As New Command(Sub()
                                               ZoomFactor -= 0.05
                                           End Sub)

    Private _ZoomResetCommand As New Command(Sub()
                                                 ZoomFactor = 1
                                             End Sub)

    Private _ZoomFitCommand As New Command(AddressOf FitImage)
    Private _zoomFactor As Double = 1
    Private _originalHeight As Integer = 0
    Private _originalWidth As Integer = 0

    Private _containerWidth As Double
    Private _containerHeight As Double

#End Region

#Region "Ctors"

    ''' <summary>
    ''' Initialisiert ein neues view model und laedt die Bilddaten.
    ''' </summary>
    ''' <param name="path">Gibt den Pfad wo das Bild liegt, an</param>
    Public Sub New(path As String)
        ' The whole file is read when the model is built. Read errors and data that is not a
        ' valid image both surface as exceptions from the constructor.
        _ImageContent = File.ReadAllBytes(path)
        InitializeImageData()
    End Sub

    ''' <summary>
    ''' Initialisiert ein neues view model und laedt die Bilddaten.
    ''' </summary>
    ''' <param name="bytes">Gibt die bytes vom Bild an</param>
    Private Sub New(bytes As IEnumerable(Of Byte))
        _ImageContent = bytes.ToArray
        InitializeImageData()
    End Sub

    ''' <summary>
    ''' Initialisiert die Basis informationen von dem Bild
    ''' </summary>
    Private Sub InitializeImageData()
        Using stream As New MemoryStream(ImageContent)
            Using bmp As New Bitmap(stream)
                _originalHeight = bmp.Height
                _originalWidth = bmp.Width
            End Using
        End Using
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gibt die bytes von dem bild zurueck
    ''' </summary>
    Public ReadOnly Property ImageContent As Byte()
        Get
            Return _ImageContent
        End Get
    End Property

    ''' <summary>
    ''' Gibt an ob das Bild in der größe des views ist
    ''' </summary>
    Private Property IsFitImage As Boolean
        Get
            Return _IsFitImage
        End Get
        Set(value As Boolean)
            _IsFitImage = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt den command für das vergroessern von dem Bild zurueck
    ''' </summary>
    Public ReadOnly Property ZoomInCommand As Command
        Get
            Return _ZoomInCommand
        End Get
    End Property

    ''' <summary>
    ''' Gibt den command für das verkleinern von dem Bild zurueck
    ''' </summary>
    Public ReadOnly Property ZoomOutCommand As Command
        Get
            Return _ZoomOutCommand
        End Get
    End Property

    ''' <summary>
    ''' Gibt den command für das zurücksetzten des Zoom faktors zurueck
    ''' </summary>
    Public ReadOnly Property ZoomResetCommand As Command
        Get
            Return _ZoomResetCommand
        End Get
    End Property

    ''' <summary>
    ''' Gibt den command für das einpassend des Bildes zurueck
    ''' </summary>
    Public ReadOnly Property ZoomFitCommand As Command
        Get
            Return _ZoomFitCommand
        End Get
    End Property

    ''' <summary>
    ''' Gibt den Zoomfaktors von dem bild zurueck
    ''' </summary>
    Public Property ZoomFactor As Double
        Get
            Return _zoomFactor
        End Get
        Set(value As Double)
            ' Clamps to the range 0.1 to 2. A fit result below 0.1 is raised to 0.1, so a 5000
            ' px wide image in a 400 px container overflows it.
            If value < 0.1 Then value = 0.1
            If value > 2 Then value = 2

            ' The derived sizes are notified and fit mode is left only when SetProperty
            ' reports a change. So any manual zoom that actually changes the value ends fit
            ' mode.
            If SetProperty(_zoomFactor, value, "ZoomFactor") Then
                OnPropertyChanged("HeightWithZoomFactor")
                OnPropertyChanged("WidthWithZoomFactor")
                IsFitImage = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gibt die Hoehe mit der Zoom adjustierung zurueck
    ''' </summary>
    Public ReadOnly Property HeightWithZoomFactor As Double
        Get
            ' For example, 800 px at a factor of 1.25 gives 1000.
            Return OriginalHeight * ZoomFactor
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Breite mit der Zoom adjustierung zurueck
    ''' </summary>
    Public ReadOnly Property WidthWithZoomFactor As Double
        Get
            Return OriginalWidth * ZoomFactor
        End Get
    End Property

    ''' <summary>
    ''' Gibt die ursprüngliche Höhe des Bildes zurueck
    ''' </summary>
    Public ReadOnly Property OriginalHeight As Integer
        Get
            Return _originalHeight
        End Get
    End Property

    ''' <summary>
    ''' Gibt die ursprüngliche Breite des Bildes zurueck
    ''' </summary>
    Public ReadOnly Property OriginalWidth As Integer
        Get
            Return _originalWidth
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Breite des Containers, in dem das Bild dargestellt wird, 
    ''' in Pixeln an oder legt diese fest
    ''' </summary>
    Public Property ContainerWidth As Double
        Get
            Return _containerWidth
        End Get
        Set(value As Double)
            ' A new width fits the image again only while fit mode is on. Once the user has
            ' zoomed by hand, resizing keeps their factor.
            If SetProperty(_containerWidth, value, "ContainerWidth") Then
                If IsFitImage Then
                    FitImage()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gibt die Höhe des Containers, in dem das Bild dargestellt wird, 
    ''' in Pixeln an oder legt diese fest
    ''' </summary>
    Public Property ContainerHeight As Double
        Get
            Return _containerHeight
        End Get
        Set(value As Double)
            If SetProperty(_containerHeight, value, "ContainerHeight") Then
                If IsFitImage Then
                    FitImage()
                End If
            End If
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Picks the largest factor at which the whole image fits the container, and never more
    ''' than 1, so small images are not enlarged. Each (100 / a * b) / 100 term equals container
    ''' size / image size. For example, 2000 x 600 in a 500 x 800 container gives 500 / 2000 =
    ''' 0.25.
    ''' </summary>
    Private Sub FitImage()

        If OriginalHeight <= ContainerHeight And OriginalWidth <= ContainerWidth Then
            ZoomFactor = 1
        ElseIf OriginalHeight <= ContainerHeight Then
            ZoomFactor = ((100 / OriginalWidth * ContainerWidth) / 100)
        ElseIf OriginalWidth <= ContainerWidth Then
            ZoomFactor = ((100 / OriginalHeight * ContainerHeight) / 100)
        Else
            Dim widthZoom As Double = ((100 / OriginalWidth * ContainerWidth) / 100)
            Dim heightZoom As Double = ((100 / OriginalHeight * ContainerHeight) / 100)

            ' The smaller ratio makes both sides fit. For example, 1600 x 1200 in 800 x 900
            ' gives 0.5 for the width and 0.75 for the height, so 0.5 is used.
            If widthZoom < heightZoom Then
                ZoomFactor = widthZoom
            Else
                ZoomFactor = heightZoom
            End If

        End If

        ' This must come after the ZoomFactor assignments, because the setter clears fit mode
        ' on every change.
        IsFitImage = True

    End Sub

#End Region

#Region "Static Methods"

    ''' <summary>
    ''' Erstellt ein Image view model mittels der daten des documents
    ''' </summary>
    ''' <param name="document">Gibt das document an in de die informationen enthalten sind</param>
    ''' <param name="showThumbnailImage">Gibt an ob mittels des Thumbnails oder 
    ''' durch Download der temp datei die informationen geladenwerden sollen</param>
    ''' <returns>Gibt das neu erstellte view model zurueck</returns>
    Public Shared Async Function CreateImageViewModel(document As DocumentItem, showThumbnailImage As Boolean) As Task(Of ImageViewModel)
        If showThumbnailImage Then
            ' The thumbnail is cached next to the temp file, with its extension replaced by
            ' ".thumbnail". It is fetched only when that file is missing, and is reused after
            ' that.
            Dim thumbnailPath As String = Path.ChangeExtension(document.GetDocumentTempFileName, ".thumbnail")
            If Not File.Exists(thumbnailPath) Then
                Dim content = Await document.GetThumbnailAsync()
                File.WriteAllBytes(thumbnailPath, content.ToArray)
            End If

            Return New ImageViewModel(thumbnailPath)
        Else
            ' The full image is downloaded before every open, and then read from the temp
            ' file.
            Await document.DownloadTempFileAsync()
            Return New ImageViewModel(document.GetDocumentTempFileName)
        End If
    End Function

#End Region

End Class
