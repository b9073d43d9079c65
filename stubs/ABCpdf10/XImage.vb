' Stand-in for XImage of the commercial PDF engine WebSupergoo.ABCpdf10: an image file decoded
' by System.Drawing (libgdiplus), with its frames (pages of a TIFF, frames of a GIF).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Namespace WebSupergoo.ABCpdf10

    Public Class XImage
        Implements IDisposable

        Private m_image As Image = Nothing
        Private m_stream As MemoryStream = Nothing
        Private m_nFrame As Integer = 1

        Public Sub SetFile(ByVal sPath As String)
            SetData(File.ReadAllBytes(sPath))
        End Sub

        Public Sub SetData(ByVal data As Byte())
            Clear()
            m_stream = New MemoryStream(data)
            m_image = Image.FromStream(m_stream)
        End Sub

        ''' <summary>The frame dimension of a multi-frame image (page for TIFF, time for GIF).</summary>
        Private ReadOnly Property Dimension As FrameDimension
            Get
                If m_image.FrameDimensionsList.Length = 0 Then Return Nothing
                Return New FrameDimension(m_image.FrameDimensionsList(0))
            End Get
        End Property

        Public ReadOnly Property FrameCount As Integer
            Get
                If Dimension Is Nothing Then Return 1
                Return m_image.GetFrameCount(Dimension)
            End Get
        End Property

        ''' <summary>The current frame, numbered from 1.</summary>
        Public Property Frame As Integer
            Get
                Return m_nFrame
            End Get
            Set(ByVal value As Integer)
                If value < 1 OrElse value > FrameCount Then Throw New ArgumentOutOfRangeException("Frame")
                If Dimension IsNot Nothing Then m_image.SelectActiveFrame(Dimension, value - 1)
                m_nFrame = value
            End Set
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return m_image.Width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return m_image.Height
            End Get
        End Property

        Public ReadOnly Property HRes As Double
            Get
                Return If(m_image.HorizontalResolution > 0, m_image.HorizontalResolution, 72.0)
            End Get
        End Property

        Public ReadOnly Property VRes As Double
            Get
                Return If(m_image.VerticalResolution > 0, m_image.VerticalResolution, 72.0)
            End Get
        End Property

        ''' <summary>The frame's size in pixels, from the origin.</summary>
        Public ReadOnly Property BoundingBox As XRect
            Get
                Return XRect.FromLbwh(0, 0, Width, Height)
            End Get
        End Property

        ''' <summary>A copy of the current frame.</summary>
        Friend Function GetBitmap() As Bitmap
            Dim bmp As New Bitmap(m_image)
            bmp.SetResolution(CSng(HRes), CSng(VRes))
            Return bmp
        End Function

        Public Sub Clear()
            If m_image IsNot Nothing Then m_image.Dispose()
            If m_stream IsNot Nothing Then m_stream.Dispose()
            m_image = Nothing
            m_stream = Nothing
            m_nFrame = 1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub

    End Class

End Namespace
