' Renders a list of strings into a GDI+ bitmap and mirrors that bitmap into an OpenGL texture,
' which is drawn as a quad centred on a given point. The bitmap, the GL texture and three parallel
' lists of text, position and brush are shared by all members: the constructors and Resize size
' the bitmap before CreateTexture allocates texture storage of that size, and AddText and SetText
' redraw everything through UpdateTexture. All GL calls need a current context on the calling
' thread.
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports OpenTK.Graphics.OpenGL
Imports OpenTK.Graphics
Imports OpenTK
Imports Ogtk3D.Geometry

Namespace Bootstrap
    Friend Class TextSprite
        Private textFontVar As Drawing.Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 12)
        Private bitmapVar As Drawing.Bitmap
        ''' <summary>
        ''' Index i of this list, textsVar and brushesVar describe the same string; AddText and
        ''' Clear change all three together to keep them in step.
        ''' </summary>
        Private positionsVar As New List(Of Drawing.PointF)
        Private textsVar As New List(Of String)
        Private brushesVar As New List(Of Drawing.Brush)
        Private textureIdVar As Integer
        ''' <summary>
        ''' Only bounds the transparent fill in UpdateTexture; the texture and quad take their size
        ''' from the bitmap.
        ''' </summary>
        Private sizeVar As Drawing.Size

        Public Sub New(ByVal s As Drawing.Size, ByVal bs As Drawing.Size)
            Me.bitmapVar = New Drawing.Bitmap(bs.Width, bs.Height)
            Me.sizeVar = s
            Me.textureIdVar = Me.CreateTexture()
        End Sub

        ''' <summary>
        ''' Builds a square bs by bs sprite holding one string at the bitmap's top-left corner, and
        ''' uploads it straight away.
        ''' </summary>
        Public Sub New(ByVal bs As Integer, ByVal s As String, ByVal col As Drawing.Color)
            textsVar.Add(s)
            positionsVar.Add(New Drawing.PointF(0, 0))
            brushesVar.Add(New Drawing.SolidBrush(col))
            bitmapVar = New Drawing.Bitmap(bs, bs)
            sizeVar = New Drawing.Size(bs, bs)
            Me.textureIdVar = Me.CreateTexture()
            Me.UpdateTexture()
        End Sub

        Public ReadOnly Property Texts As String()
            Get
                Return Me.textsVar.ToArray
            End Get
        End Property

        Public Property TextFont As Drawing.Font
            Get
                Return Me.textFontVar
            End Get
            Set(ByVal value As Drawing.Font)
                Me.textFontVar = value
            End Set
        End Property

        Public Sub SetText(ByVal ind As Integer, ByVal s As String)
            ' An index past the end is ignored, while a negative index throws from the list
            ' indexer.
            If ind < Me.textsVar.Count Then
                Me.textsVar(ind) = s
                Me.UpdateTexture()
            End If
        End Sub

        ''' <summary>
        ''' The strings are kept, but the new texture holds the blank new bitmap until the next
        ''' AddText or SetText redraws them.
        ''' </summary>
        Public Sub Resize(ByVal s As Drawing.Size, ByVal bs As Drawing.Size)
            Me.bitmapVar.Dispose()
            Me.bitmapVar = New Drawing.Bitmap(bs.Width, bs.Height)
            Me.sizeVar = s
            Me.ReleaseTexture()
            Me.textureIdVar = Me.CreateTexture()
        End Sub

        Public Sub ReleaseTexture()
            ' Names from GenTextures are nonzero, so this skips a texture that was never created.
            If Me.textureIdVar > 0 Then
                GL.DeleteTexture(Me.textureIdVar)
            End If
        End Sub

        ''' <summary>
        ''' Only empties the lists; the bitmap and texture keep the last drawn text.
        ''' </summary>
        Public Sub Clear()
            Me.textsVar.Clear()
            Me.positionsVar.Clear()
            Me.brushesVar.Clear()
        End Sub

        Public Sub AddText(ByVal s As String, ByVal pf As Drawing.PointF, ByVal b As Drawing.Brush)
            Me.textsVar.Add(s)
            Me.positionsVar.Add(pf)
            Me.brushesVar.Add(b)
            Me.UpdateTexture()
        End Sub

        Private Sub UpdateTexture()
            ' With no strings the bitmap and texture are left untouched.
            If Me.textsVar.Count > 0 Then
                Using g As Drawing.Graphics = Drawing.Graphics.FromImage(Me.bitmapVar)
                    g.Clear(Drawing.Color.FromArgb(0, 0, 0, 0))
                    Using clearBrush As New Drawing.SolidBrush(Drawing.Color.FromArgb(0, 0, 0, 0))
                        g.FillRectangle(clearBrush, 0, 0, Me.sizeVar.Width, Me.sizeVar.Height)
                    End Using
                    g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
                    For i As Integer = 0 To Me.textsVar.Count - 1
                        ' Strings are drawn in list order, so a later string overlaps earlier
                        ' ones.
                        g.DrawString(Me.textsVar(i), Me.textFontVar, Me.brushesVar(i), Me.positionsVar(i))
                    Next
                End Using
                Dim bmd As BitmapData = Me.bitmapVar.LockBits(New Drawing.Rectangle(0, 0, Me.bitmapVar.Width, Me.bitmapVar.Height), ImageLockMode.ReadOnly, Drawing.Imaging.PixelFormat.Format32bppArgb)
                ' TexSubImage2D writes into the texture bound to Texture2D, so this sprite's texture
                ' is bound first; a GL context has to be current when this runs.
                GL.BindTexture(TextureTarget.Texture2D, Me.textureIdVar)
                ' Overwrites storage allocated by CreateTexture, which holds because the bitmap
                ' has not changed size since that call.
                GL.TexSubImage2D(TextureTarget.Texture2D, 0, 0, 0, Me.bitmapVar.Width, Me.bitmapVar.Height,
                                 OpenTK.Graphics.OpenGL.PixelFormat.Bgra, PixelType.UnsignedByte, bmd.Scan0)
                Me.bitmapVar.UnlockBits(bmd)
            End If
        End Sub

        Public Sub Draw(ByVal trans As Vector3)
            Dim uvs(3) As Vector2
            Dim points(3) As Vector3
            uvs(0) = New Vector2(0, 0)
            uvs(1) = New Vector2(1, 0)
            uvs(2) = New Vector2(1, 1)
            uvs(3) = New Vector2(0, 1)
            Dim minX, minY, minZ As Single
            ' The quad is as many world units wide and high as the bitmap has pixels; a 256 by 64
            ' bitmap gives corners at trans plus or minus 128 in X and 32 in Y.
            minX = Me.bitmapVar.Width / 2
            minY = Me.bitmapVar.Height / 2
            minZ = 0
            ' UV (0,0) goes to the top-left corner, matching bitmap row 0, which the upload stores
            ' first.
            points(3) = trans + New Vector3(-minX, -minY, minZ)
            points(2) = trans + New Vector3(minX, -minY, minZ)
            points(1) = trans + New Vector3(minX, minY, minZ)
            points(0) = trans + New Vector3(-minX, minY, minZ)
            Dim wasBlendDisabled As Boolean = Not GL.IsEnabled(EnableCap.Blend)
            ' The label faces the viewer whatever the cull mode, which is restored afterwards too.
            Dim wasCulling As Boolean = GL.IsEnabled(EnableCap.CullFace)
            GL.Disable(EnableCap.CullFace)
            GL.Enable(EnableCap.Blend)
            ' Source colour is added unscaled and the background is scaled by one minus source
            ' alpha, so cleared pixels, all zero, leave the background unchanged.
            GL.BlendFunc(BlendingFactorSrc.One, BlendingFactorDest.OneMinusSrcAlpha)
            GL.Enable(EnableCap.Texture2D)
            GL.BindTexture(TextureTarget.Texture2D, Me.textureIdVar)
            GL.Begin(PrimitiveType.Quads)
            GL.Color4(1.0!, 1.0!, 1.0!, 1.0!)
            GL.TexCoord2(uvs(0))
            GL.Vertex3(points(0))
            GL.TexCoord2(uvs(1))
            GL.Vertex3(points(1))
            GL.TexCoord2(uvs(2))
            GL.Vertex3(points(2))
            GL.TexCoord2(uvs(3))
            GL.Vertex3(points(3))
            GL.End()
            If wasBlendDisabled Then
                GL.Disable(EnableCap.Blend)
            End If
            If wasCulling Then GL.Enable(EnableCap.CullFace)
            ' Texturing and the binding are reset whatever they were before Draw.
            GL.Disable(EnableCap.Texture2D)
            GL.BindTexture(TextureTarget.Texture2D, 0)
        End Sub

        Private Function CreateTexture() As Integer
            ' Replace makes the texel colour the fragment colour, ignoring the vertex colour; this
            ' mode is global GL state, not per texture.
            GL.TexEnv(TextureEnvTarget.TextureEnv, TextureEnvParameter.TextureEnvMode, CSng(TextureEnvMode.Replace))
            Dim i As Integer
            Dim bmp As Drawing.Bitmap = bitmapVar
            GL.GenTextures(1, i)
            GL.BindTexture(TextureTarget.Texture2D, i)
            Dim bmd As BitmapData = bmp.LockBits(New Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, Drawing.Imaging.PixelFormat.Format32bppArgb)
            ' Format32bppArgb stores bytes as B, G, R, A in memory, which is why Bgra is given as
            ' the source format.
            GL.TexImage2D(TextureTarget.Texture2D, 0, PixelInternalFormat.Rgba, bmd.Width, bmd.Height, 0, OpenTK.Graphics.OpenGL.PixelFormat.Bgra, PixelType.UnsignedByte,
                          bmd.Scan0)
            GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMinFilter, CInt(TextureMagFilter.Linear))
            GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMagFilter, CInt(TextureMagFilter.Linear))

            ' Waits for GL to finish with the upload before UnlockBits releases the memory behind
            ' Scan0.
            GL.Finish()
            bmp.UnlockBits(bmd)
            Return i
        End Function

    End Class
End Namespace
