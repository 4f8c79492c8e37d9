Imports System.Drawing
Imports OpenTK
Imports OpenTK.Graphics.OpenGL
Imports System.Drawing.Imaging

Namespace Ogtk3D.Geometry
    ''' <summary>
    ''' Holds lines of text with their positions and brushes, draws them with GDI+ into one bitmap,
    ''' and copies that bitmap into an OpenGL texture. Draw then shows the texture on a quad centred
    ''' on a given point. Every member that creates, updates, deletes or draws the texture calls GL,
    ''' so a GL context must be current.
    ''' </summary>
    Friend Class Text2D
#Disable Warning
        Private _textFont As Font = New Font(FontFamily.GenericMonospace, 12)
        Private TextBitmap As Bitmap
        ''' <summary>
        ''' _positions, _colours and _lines are parallel lists that share one index. The constructor
        ''' and AddText append to all three together, and Clear empties all three. Update changes
        ''' only _lines, so an entry keeps its position and brush.
        ''' </summary>
        Private _positions As New List(Of PointF)
        Private _lines As New List(Of String)
        Private _colours As New List(Of Brush)
        Private _textureId As Integer
        ''' <summary>
        ''' Sets the size of the area that UpdateText fills before drawing. The square constructor
        ''' sets it to the bitmap size.
        ''' </summary>
        Private _clientSize As Size
#Enable Warning

        ''' <summary>
        ''' Allocates texture storage from the blank bitmap, so nothing shows until text is added
        ''' through AddText.
        ''' </summary>
        Public Sub New(ClientSize As Size, areaSize As Size)
            TextBitmap = New Bitmap(areaSize.Width, areaSize.Height)
            _clientSize = ClientSize
            _textureId = CreateTexture()
        End Sub

        Public Sub New(size As Integer, text As String, color As Color)
            _lines.Add(text)
            _positions.Add(New PointF(0.0F, 0.0F))
            _colours.Add(New SolidBrush(color))
            TextBitmap = New Bitmap(size, size)
            _clientSize = New Size(size, size)
            ' The texture must exist before UpdateText runs, because UpdateText only overwrites
            ' existing storage with TexSubImage2D.
            _textureId = CreateTexture()
            UpdateText()
        End Sub

        Public ReadOnly Property TextValues As String()
            Get
                Return _lines.ToArray
            End Get
        End Property

        ''' <summary>
        ''' A new font is used only at the next redraw, which Update or AddText triggers.
        ''' </summary>
        Public Property Font As Font
            Get
                Return _textFont
            End Get
            Set(value As System.Drawing.Font)
                _textFont = value
            End Set
        End Property

        ''' <summary>
        ''' An index at or past Count is ignored without error. A valid index redraws every line,
        ''' not just the changed one.
        ''' </summary>
        Public Sub Update(index As Integer, newText As String)
            If index < _lines.Count Then
                _lines(index) = newText
                UpdateText()
            End If
        End Sub
        ''' <summary>
        ''' Resize
        ''' </summary>
        Public Sub Resize(ClientSize As Size, areaSize As Size)
            ' The old texture is deleted and a new one is sized to the new bitmap. The lines stay
            ' in the lists but are not redrawn, so the texture is blank until the next Update or
            ' AddText.
            TextBitmap.Dispose()
            TextBitmap = New Bitmap(areaSize.Width, areaSize.Height)
            _clientSize = ClientSize
            Dispose()
            _textureId = CreateTexture()
        End Sub
        ''' <summary>
        ''' Dispose
        ''' </summary>
        Public Sub Dispose()
            ' GL never hands out texture name 0, so a value above 0 means a texture was created.
            If _textureId > 0 Then
                GL.DeleteTexture(_textureId)
            End If
        End Sub
        ''' <summary>
        ''' Clear
        ''' </summary>
        Public Sub Clear()
            ' Only the lists are emptied. UpdateText skips empty lists, so the last rendered image
            ' stays in the texture until text is added again.
            _lines.Clear()
            _positions.Clear()
            _colours.Clear()
        End Sub

        ''' <summary>
        ''' AddText
        ''' </summary>
        Public Sub AddText(s As String, pos As PointF, col As Brush)
            _lines.Add(s)
            _positions.Add(pos)
            _colours.Add(col)
            UpdateText()
        End Sub

        ''' <summary>
        ''' Redraws every line into the bitmap and uploads the whole bitmap. The upload fits only
        ''' because CreateTexture sized the storage from this same bitmap.
        ''' </summary>
        Private Sub UpdateText()
            If _lines.Count > 0 Then
                Dim bmpData As BitmapData
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(TextBitmap)
                    ' Resets every pixel to transparent black, so earlier text does not remain and
                    ' the background blends away in Draw.
                    g.Clear(Color.FromArgb(0, 0, 0, 0))
                    Using clearBrush As New SolidBrush(Color.FromArgb(0, 0, 0, 0))
                        g.FillRectangle(clearBrush, 0, 0, _clientSize.Width, _clientSize.Height)
                    End Using
                    g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                    For i As Integer = 0 To _lines.Count - 1
                        g.DrawString(_lines(i), _textFont, _colours(i), _positions(i))
                    Next
                End Using

                ' Format32bppArgb is stored in memory as B, G, R, A bytes on little-endian
                ' machines, which is why the upload declares Bgra.
                bmpData = TextBitmap.LockBits(New Rectangle(0, 0, TextBitmap.Width, TextBitmap.Height), _
                    ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

                GL.BindTexture(TextureTarget.Texture2D, _textureId)
                GL.TexSubImage2D(TextureTarget.Texture2D,
                                0, 0, 0,
                                TextBitmap.Width,
                                TextBitmap.Height,
                                OpenTK.Graphics.OpenGL.PixelFormat.Bgra, PixelType.UnsignedByte,
                                bmpData.Scan0)

                TextBitmap.UnlockBits(bmpData)
            End If
        End Sub

        ''' <summary>
        ''' The quad is the bitmap's pixel size in current model units. For example, a 200×100
        ''' bitmap centred at the origin spans x from −100 to 100 and y from −50 to 50. Texture
        ''' coordinate (0,0), the bitmap's first row, maps to the upper-left corner, so text reads
        ''' upright when y points up.
        ''' </summary>
        Public Sub Draw(center As Vector3)

            Dim truePoints(3) As Vector3
            Dim quadVertices(3) As Vector2


            quadVertices(0) = New Vector2(0, 0)
            quadVertices(1) = New Vector2(1, 0)
            quadVertices(2) = New Vector2(1, 1)
            quadVertices(3) = New Vector2(0, 1)
            Dim w As Single = TextBitmap.Width / 2
            Dim h As Single = TextBitmap.Height / 2
            Dim offset As Single = 0
            truePoints(3) = center + New Vector3(-w, -h, offset)
            truePoints(2) = center + New Vector3(w, -h, offset)
            truePoints(1) = center + New Vector3(w, h, offset)
            truePoints(0) = center + New Vector3(-w, h, offset)


            ' Records whether blending was off so it can be restored afterwards. Without this,
            ' Draw would leave blending on for later drawing.
            Dim special As Boolean = Not GL.IsEnabled(EnableCap.Blend)
            GL.Enable(EnableCap.Blend)
            ' Source colour is added unscaled and the destination is kept in proportion to one
            ' minus source alpha. A fully transparent black texel therefore leaves the pixel
            ' behind unchanged.
            GL.BlendFunc(BlendingFactorSrc.One, BlendingFactorDest.OneMinusSrcAlpha)

            GL.Enable(EnableCap.Texture2D)
            GL.BindTexture(TextureTarget.Texture2D, _textureId)

            GL.Begin(PrimitiveType.Quads)
            ' White avoids tinting if the texture environment is ever Modulate instead of Replace.
            GL.Color4(1.0F, 1.0F, 1.0F, 1.0F)
            GL.TexCoord2(quadVertices(0))
            GL.Vertex3(truePoints(0))
            GL.TexCoord2(quadVertices(1))
            GL.Vertex3(truePoints(1))
            GL.TexCoord2(quadVertices(2))
            GL.Vertex3(truePoints(2))
            GL.TexCoord2(quadVertices(3))
            GL.Vertex3(truePoints(3))
            GL.End()

            If special Then
                GL.Disable(EnableCap.Blend)
            End If

            ' Texturing is left disabled and no texture is bound, whatever the state was before
            ' the call.
            GL.Disable(EnableCap.Texture2D)
            GL.BindTexture(TextureTarget.Texture2D, 0)

        End Sub
        ''' <summary>
        ''' CreateTexture
        ''' </summary>
        Private Function CreateTexture() As Integer
            ' standard texture initializations
            Dim textId As Integer
            Dim bmp As Bitmap = TextBitmap
            ' The environment mode belongs to the texture unit, not to this texture, so Replace
            ' stays in force for other textured drawing as well.
            GL.TexEnv(TextureEnvTarget.TextureEnv, TextureEnvParameter.TextureEnvMode, CType(TextureEnvMode.Replace, Single))


            GL.GenTextures(1, textId)
            GL.BindTexture(TextureTarget.Texture2D, textId)

            ' The bitmap must stay locked until TexImage2D has read from Scan0.
            Dim bmp_data As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

            ' save it to the video card
            GL.TexImage2D(TextureTarget.Texture2D, 0, PixelInternalFormat.Rgba, bmp_data.Width, bmp_data.Height, 0,
                          OpenTK.Graphics.OpenGL.PixelFormat.Bgra, PixelType.UnsignedByte, bmp_data.Scan0)

            ' these must be configured or it may not render
            GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMinFilter, CType(All.Linear, Integer))
            GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMagFilter, CType(TextureMagFilter.Linear, Integer))

            ' done saving to video card - so we can free up this bit of memory
            GL.Finish()
            ' Unlocks only after GL.Finish, so GL has completed the upload before the pixel memory
            ' is released.
            bmp.UnlockBits(bmp_data)
            Return textId
        End Function

    End Class
End Namespace
