Imports OpenTK.Graphics.OpenGL
Imports OpenTK.Graphics
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports OpenTK
Imports OpenTK.Platform
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Namespace Ogtk3D
Partial Public Class OpenTKUserControl
    Inherits UserControl

#Region "Events"

    ''' <summary>
    ''' Provides an additional step after the EventHanders for KeyUp are called, without need to override 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event KeyUpPost As EventHandler(Of KeyEventArgs)

    ''' <summary>
    ''' Provides an additional step after the EventHanders for KeyDown are called, without need to override 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event KeyDownPost As EventHandler(Of KeyEventArgs)

    ''' <summary>
    ''' Provides an additional step after the EventHanders for KeyPress are called, without need to override 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event KeyPressPost As EventHandler(Of System.Windows.Forms.KeyPressEventArgs)

    ''' <summary>
    ''' Allows to update the Camera directly using Mouse movement
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Behavior"), Description("Gets or Sets whether the mouse directly affects the 3D Scene")>
    Public Property ApplyMouseMotion() As Boolean
        Get
            Return _enableMouseInput
        End Get
        Set(ByVal value As Boolean)
            _enableMouseInput = value
            ' Each assignment calls attach or detach again, even when the value is unchanged.
            If value = True Then
                AttachMouseEvents()
            Else
                DetachMouseEvents()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Provides the time to re-draw the frame in miliseconds
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Time to re-draw the frame in miliseconds")>
    Public ReadOnly Property FrameDrawTimeInMS() As Double
        Get
            Return _elapsedSeconds
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether the GL Element is available
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    <Category("Info"), Description("Returns true once the GL items are available")> _
Public ReadOnly Property IsReady() As Boolean
        Get
            Return _glReady
        End Get
    End Property

    ''' <summary>
    ''' Provides the total number of Facets in the project; includes both the triangle setns and face buffer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Total number of facets in the scene")>
    Public ReadOnly Property TotalFacets() As Integer
        Get
            If _triangleVertices IsNot Nothing Then
                ' Each face index triple counts as one facet, and each entry in _triangleVertices
                ' adds one more. Integer division drops leftover indices, e.g. 31 indices plus 4
                ' entries give 10 + 4 = 14.
                Return FacetCount \ 3 + _triangleVertices.Count 'Each buffer is taking a triangle indicator
            Else
                Return FacetCount \ 3
            End If
        End Get
    End Property

    ''' <summary>
    ''' Total number of Edges in the project
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Total number of edges in the scene")>
    Public ReadOnly Property TotalEdges() As Integer
        Get
            Dim iLinesCount As Integer
            ' Two indices per edge; an odd count drops the trailing index, so 7 gives 3. Each
            ' entry in _lineVertices adds one more.
            iLinesCount = Me.EdgeCount \ 2
            If _lineVertices IsNot Nothing Then iLinesCount += _lineVertices.Count

            Return iLinesCount
        End Get
    End Property

    ''' <summary>
    ''' Total number of vertices composing the scene
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Total number of vertices in the scene")>
    Public ReadOnly Property TotalVertices() As Integer
        Get
            ' PointCount plus the loose point list; a Nothing list adds nothing.
            If PointVertices IsNot Nothing Then
                Return PointCount + PointVertices.Count
            Else
                Return PointCount
            End If
        End Get
    End Property

    <Category("Info"), Description("Next index to be used in the buffer assignment")>
    Friend ReadOnly Property NextBufferIndex() As Integer
        Get
            ' The next free slot is one past the largest key held in the point, line and triangle
            ' lists, and at least LastFacetIndex, so no key still present is given again. A
            ' Nothing or empty list adds nothing. E.g. LastFacetIndex 90 and keys 90 and 93 = 94.
            Dim iReturn As Integer = LastFacetIndex
            If PointVertices IsNot Nothing AndAlso PointVertices.Count > 0 Then iReturn = Math.Max(iReturn, PointVertices.Keys.Max + 1)
            If _lineVertices IsNot Nothing AndAlso _lineVertices.Count > 0 Then iReturn = Math.Max(iReturn, _lineVertices.Keys.Max + 1)
            If _triangleVertices IsNot Nothing AndAlso _triangleVertices.Count > 0 Then iReturn = Math.Max(iReturn, _triangleVertices.Keys.Max + 1)

            Return iReturn
        End Get
    End Property

    ''' <summary>
    ''' Returns a Bitmap  of the currently rendered screen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Screenshot of the scene")>
    Public ReadOnly Property Screenshot() As Bitmap
        Get
            ' Returns Nothing before the GL context exists and in the designer, so callers must
            ' check for Nothing.
            If (Not _glReady OrElse Me.IsInDesignMode) Then Return Nothing

            Try
                ' A zero width or height, for example when the form is minimised, makes the Bitmap
                ' constructor throw ArgumentException, which reaches the caller through the
                ' rethrow below.
                Me.OpenGlView.MakeCurrent()
                Dim shot As New Bitmap(Me.OpenGlView.ClientSize.Width, Me.OpenGlView.ClientSize.Height)
                Dim data As BitmapData = shot.LockBits(OpenGlView.ClientRectangle, ImageLockMode.WriteOnly, Imaging.PixelFormat.Format24bppRgb)

                ' OpenGL returns rows bottom-up from the lower-left corner. Bgr matches the byte
                ' order of a 24bpp GDI+ bitmap in memory. GDI+ pads each row to a multiple of 4
                ' bytes, and GL's default pack alignment is also 4, so widths that are not a
                ' multiple of 4 still line up. Changing GL.PixelStore PackAlignment elsewhere
                ' would skew the image.
                OpenTK.Graphics.OpenGL.GL.ReadPixels(0, 0, Me.OpenGlView.ClientSize.Width, Me.OpenGlView.ClientSize.Height, _
                                                     OpenTK.Graphics.OpenGL.PixelFormat.Bgr, _
                                                     OpenTK.Graphics.OpenGL.PixelType.UnsignedByte, data.Scan0)

                shot.UnlockBits(data)
                ' Undoes the bottom-up row order of ReadPixels so that row 0 is the top of the
                ' view.
                shot.RotateFlip(RotateFlipType.RotateNoneFlipY)

                Return shot
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property

#End Region 'Events

    ''' <summary>
    ''' Allows to determine at runtime, whether the control is being run in Design or Runtime Mode;
    ''' Helps in managing code execution accordingly.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Indicates whether the control is being run in design mode (which does not allow interaction)")>
    Public ReadOnly Property IsInDesignMode() As Boolean
        Get
            Return Me.DesignMode
        End Get
    End Property

    ''' <summary>
    ''' Used for debugging and troubleshooting purposes.
    ''' </summary>
    ''' <value>If no error has occured, GetLastError returns GL.NoError; 
    ''' Once more then 1 error per frame occurs, only the very first error is saved and returned; all following erros are ignored.
    ''' </value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Provides the last raised OpenGL Error")> _
    Public ReadOnly Property GetLastError() As OpenTK.Graphics.OpenGL.ErrorCode
        Get
            ' Nothing converts to enum value 0, which is ErrorCode.NoError.
            If (Me.IsInDesignMode OrElse Not _glReady) Then Return Nothing
            ' GL.GetError returns one recorded error and clears that flag, so each read consumes
            ' it. A second read can give a different code, or NoError once all flags are cleared.
            Return OpenTK.Graphics.OpenGL.GL.GetError()
        End Get
    End Property

    ''' <summary>
    ''' Returns whether or not the card is operating in Advanced or Forced Mode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Indicates that the OpenGL driver does not support advanced rendering and is being used in a compatibility mode")> _
    Public ReadOnly Property ForcedMode() As Boolean
        Get
            Return _isSelecting
        End Get
    End Property


    ''' <summary>
    ''' Provides text data relating to the graphics card
    ''' Examples are
    ''' GL_RENDERER, GL_EXTENSTION, GL_VENDOR and so on.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Provides the available graphics properties")> _
Public ReadOnly Property GraphicsProperties() As Dictionary(Of String, String)
        Get
            ' A fresh empty dictionary is returned until GL information has been gathered. After
            ' that the internal dictionary itself is returned, so changes made by the caller alter
            ' it.
            If _glInfo Is Nothing Then Return New Dictionary(Of String, String)()
            Return _glInfo
        End Get
    End Property

    ''' <summary>
    ''' Provides the current (development) version of the class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Info"), Description("Provides the development version of the library")>
    Public ReadOnly Property InternalVersion() As String
        Get
            Return Bootstrap.EmbeddedStrings.ReadString(5040)
        End Get
    End Property

#Region "View"
    ''' <summary>
    ''' Returns or Sets the View Mode (Either Orthographic or Perspective)
    ''' </summary>
    ''' <value>Returns or Sets the view mode for the scene</value>
    ''' <returns>Provides the Enums.ViewMode currently set for the scene viewing</returns>
    ''' <remarks></remarks>
    <Category("View"), Description("Gets or Sets the View Mode for 3D content")>
    Public Property ProjectionMode() As Enums.ViewMode
        Get
            ' In the designer, or with no camera, this is always Perspective; any camera mode
            ' other than Orthographic is also reported as Perspective.
            If _camera IsNot Nothing AndAlso Not Me.IsInDesignMode Then
                Select Case _camera.ViewMode
                    Case Camera3D.View.Orthographic
                        Return Enums.ViewMode.Orthographic
                    Case Else
                        Return Enums.ViewMode.Perspective
                End Select
            End If
            Return Enums.ViewMode.Perspective
        End Get
        Set(ByVal value As Enums.ViewMode)
            ' Unlike ViewDirection this does not wait for GL; with no camera the value is dropped.
            If Not _camera Is Nothing Then
                Select Case value
                    Case Enums.ViewMode.Orthographic
                        _camera.ViewMode = Camera3D.View.Orthographic
                    Case Else
                        _camera.ViewMode = Camera3D.View.Perspective
                End Select

                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns or Sets the View Mode (Either Orthographic or Perspective)
    ''' </summary>
    ''' <value>Returns or Sets the view mode for the scene</value>
    ''' <returns>Provides the Enums.ViewDirection currently set for the scene viewing</returns>
    ''' <remarks></remarks>
    <Category("View"), Description("Gets or Sets the initial view direction")>
    Public Property ViewDirection() As Enums.ViewDirection
        Get
            ' General is reported whenever the camera or GL is not ready, or in the designer.
            If _camera IsNot Nothing AndAlso _glReady AndAlso Not Me.IsInDesignMode Then
                Return _camera.GetCurrentView()
            End If
            Return Enums.ViewDirection.General
        End Get
        Set(ByVal value As Enums.ViewDirection)
            ' Dropped, not deferred, when set before GL is ready.
            If Not _camera Is Nothing AndAlso _glReady Then
                _camera.SetCurrentView(value)
                Me.Invalidate()
            End If
        End Set
    End Property
#End Region

#Region "Display Colors"

    ''' <summary>
    ''' Provides a read-only list of the Background Colors
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Colors"), Description("Gets or Sets the colors for the background")>
    Public ReadOnly Property BackgroundColors() As ReadOnlyCollection(Of Color)
        Get
            ' The order is top left, top right, bottom right, bottom left (clockwise from the top
            ' left), which is not the parameter order of SetBackgroundColors.
            Dim colors() As Color = {QuadColor1, QuadColor4, QuadColor3, QuadColor2}
            Return New ReadOnlyCollection(Of Color)(colors)
        End Get
    End Property

    ''' <summary>
    ''' Method to set the 4 colors of the background
    ''' </summary>
    ''' <param name="topLeft">Background color for the Top Left corner</param>
    ''' <param name="topRight">Background color for the Top Right corner</param>
    ''' <param name="bottomLeft">Background color for the Bottom left corner</param>
    ''' <param name="bottomRight">Background color for the Bottom right corner</param>
    ''' <remarks></remarks>
    Public Sub SetBackgroundColors(ByVal topLeft As Color, ByVal topRight As Color, ByVal bottomLeft As Color, ByVal bottomRight As Color)
        ' QuadColor1 is top left, 2 bottom left, 3 bottom right and 4 top right. Keep this mapping
        ' in step with BackgroundColors and the single-corner setters.
        QuadColor1 = topLeft
        QuadColor4 = topRight
        QuadColor3 = bottomRight
        QuadColor2 = bottomLeft

        ' The colours are stored even before GL is ready; only the repaint request waits for it.
        If _glReady Then Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Method to set the 2 colors of the background
    ''' </summary>
    ''' <param name="top">Background color for the Top corners</param>
    ''' <param name="bottom">Background color for the Bottom corners</param>
    ''' <remarks></remarks>
    Public Sub SetBackgroundColors(ByVal top As Color, ByVal bottom As Color)
        QuadColor1 = top
        QuadColor4 = top
        QuadColor3 = bottom
        QuadColor2 = bottom

        If _glReady Then Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Uniforms the Background Color
    ''' </summary>
    ''' <param name="uniform"></param>
    ''' <remarks></remarks>
    Public Sub SetBackgroundColors(ByVal uniform As Color)
        QuadColor1 = uniform
        QuadColor4 = uniform
        QuadColor3 = uniform
        QuadColor2 = uniform

        If _glReady Then Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Sets the Top Left Background Color only
    ''' </summary>
    ''' <param name="color"></param>
    ''' <remarks></remarks>
    Public Sub SetTopLeftBackgroundColor(ByVal color As Color)
        QuadColor1 = color

        If _glReady Then Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Sets the Top Right Background Color only
    ''' </summary>
    ''' <param name="color"></param>
    ''' <remarks></remarks>
    Public Sub SetTopRightBackgroundColor(ByVal color As Color)
        QuadColor4 = color

        If _glReady Then Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Sets the Bottom Left Background Color Only
    ''' </summary>
    ''' <param name="color"></param>
    ''' <remarks></remarks>
    Public Sub SetBottomLeftBackgroundColor(ByVal color As Color)
        QuadColor2 = color

        If _glReady Then Me.Invalidate()
    End Sub


    ''' <summary>
    ''' Sets the Bottom Right Background Color Only
    ''' </summary>
    ''' <param name="color"></param>
    ''' <remarks></remarks>
    Public Sub SetBottomRightBackgroundColor(ByVal color As Color)
        QuadColor3 = color

        If _glReady Then Me.Invalidate()
    End Sub


    ''' <summary>
    ''' Gets/Sets the ambient light color of the scene
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Colors"), Description("Gets or Sets the ambient light color")> _
    Public Property AmbientLightColor() As Color
        Get
            If _ambientColor.Length > 3 Then
                ' Index 3 is read as alpha and indexes 0 to 2 as red, green and blue. CType to
                ' Byte rounds, so 0.5 * 255 = 127.5 becomes 128. It throws OverflowException when
                ' a component times 255 rounds outside 0 to 255.
                Return Color.FromArgb(CType(_ambientColor(3) * 255, Byte), CType(_ambientColor(0) * 255, Byte), _
                                      CType(_ambientColor(1) * 255, Byte), CType(_ambientColor(2) * 255, Byte))
            ElseIf _ambientColor.Length = 3 Then
                ' A three-element array is treated as fully opaque.
                Return Color.FromArgb(255, CType(_ambientColor(0) * 255, Byte), CType(_ambientColor(1) * 255, Byte), CType(_ambientColor(2) * 255, Byte))
            Else
                ' Fewer than three components fall back to orange.
                Return Color.Orange
            End If
        End Get
        Set(ByVal value As Color)
            ' This setter stores red, green, blue, alpha, matching the getter, and requests no
            ' repaint.
            _ambientColor = New Single() {CType(value.R / 255.0F, Single), CType(value.G / 255.0F, Single), _
                                              CType(value.B / 255.0F, Single), CType(value.A / 255.0F, Single)}
        End Set
    End Property

    ''' <summary>
    ''' Changes the ambient light color of the scene
    ''' </summary>
    ''' <param name="color">Color to be assigned to the global ambient light</param>
    ''' <remarks></remarks>
    Public Sub SetAmbientLightColor(ByVal color As Color)
        ' Stores red, green, blue, alpha like the property, and requests a repaint once GL is
        ' ready.
        _ambientColor = New Single() {CType(color.R / 255, Single), CType(color.G / 255, Single), _
                                          CType(color.B / 255, Single), CType(color.A / 255, Single)}

        If _glReady Then Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Changes the ambient light color of the scene
    ''' </summary>
    ''' <param name="rgb">3 values representing Red, Green, Blue colors in this order</param>
    ''' <remarks></remarks>
    Public Sub SetAmbientLightColor(ByVal rgb() As Byte)
        ' Nothing or fewer than three bytes leaves the colour unchanged with no repaint, and extra
        ' elements are ignored. An opaque alpha of 1 follows the scaled components, e.g. 255 gives
        ' 1.0 and 128 gives about 0.502.
        If rgb IsNot Nothing AndAlso rgb.Length >= 3 Then
            _ambientColor = New Single() {CType(rgb(0) / 255, Single), CType(rgb(1) / 255, Single), CType(rgb(2) / 255, Single), 1}

            If _glReady Then Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Changes the ambient light color of the scene
    ''' </summary>
    ''' <param name="rgb">3 values representing Red, Green, Blue colors in this order</param>
    ''' <remarks></remarks>
    Public Sub SetAmbientLightColor(ByVal rgb() As Integer)
        ' The "/" operator does floating-point division, so 128 gives about 0.502. Values above
        ' 255 or below 0 give components outside 0 to 1, which the AmbientLightColor getter cannot
        ' convert to Byte.
        If rgb IsNot Nothing AndAlso rgb.Length >= 3 Then
            _ambientColor = New Single() {CType(rgb(0) / 255, Single), CType(rgb(1) / 255, Single), CType(rgb(2) / 255, Single), 1}

            If _glReady Then Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Changes the ambient light color of the scene
    ''' </summary>
    ''' <param name="rgb">3 values representing Red, Green, Blue colors in this order</param>
    ''' <remarks></remarks>
    Public Sub SetAmbientLightColor(ByVal rgb() As Single)
        ' Components are stored as given, so they are expected in 0 to 1 for the getter's Byte
        ' conversion to succeed.
        If rgb IsNot Nothing AndAlso rgb.Length >= 3 Then
            _ambientColor = New Single() {rgb(0), rgb(1), rgb(2), 1}

            If _glReady Then Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Gets/Sets the specular component of the colors -- direct enlightened component
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Colors"), Description("Gets or Sets the specular component of the face colors")> _
Public Property SpecularColor() As Color
        Get
            ' This follows the same layout and conversion rules as AmbientLightColor: index 3 is
            ' alpha, and the Byte conversion rounds and throws for components outside 0 to 1.
            If _diffuseColor.Length > 3 Then
                Return Color.FromArgb(CType(_diffuseColor(3) * 255, Byte), CType(_diffuseColor(0) * 255, Byte), _
                                                  CType(_diffuseColor(1) * 255, Byte), CType(_diffuseColor(2) * 255, Byte))
            ElseIf _diffuseColor.Length = 3 Then
                Return Color.FromArgb(255, CType(_diffuseColor(0) * 255, Byte), CType(_diffuseColor(1) * 255, Byte), CType(_diffuseColor(2) * 255, Byte))
            Else
                Return Color.Orange
            End If
        End Get
        Set(ByVal value As Color)
            _diffuseColor = New Single() {CType(value.R / 255.0F, Single), CType(value.G / 255.0F, Single), _
                                                      CType(value.B / 255.0F, Single), CType(value.A / 255.0F, Single)}
        End Set
    End Property

    ''' <summary>
    ''' Changes the specular light color of the scene
    ''' </summary>
    ''' <param name="color">Color to be assigned to the global specular light</param>
    ''' <remarks></remarks>
    Public Sub SetSpecularColor(ByVal color As Color)
        ' This follows the same layout as SetAmbientLightColor: red, green, blue, alpha.
        _diffuseColor = New Single() {CType(color.R / 255, Single), CType(color.G / 255, Single), _
                                                 CType(color.B / 255, Single), CType(color.A / 255, Single)}

        If _glReady Then Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Changes the specular color of the scene
    ''' </summary>
    ''' <param name="rgb">3 values representing Red, Green, Blue colors in this order</param>
    ''' <remarks></remarks>
    Public Sub SetSpecularColor(ByVal rgb() As Byte)
        ' Nothing or fewer than three bytes leaves the colour unchanged; an opaque alpha of 1
        ' follows the scaled components.
        If rgb IsNot Nothing AndAlso rgb.Length >= 3 Then
            _diffuseColor = New Single() {CType(rgb(0) / 255, Single), CType(rgb(1) / 255, Single), CType(rgb(2) / 255, Single), 1}

            If _glReady Then Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Changes the specular color of the scene
    ''' </summary>
    ''' <param name="rgb">3 values representing Red, Green, Blue colors in this order</param>
    ''' <remarks></remarks>
    Public Sub SetSpecularColor(ByVal rgb() As Integer)
        ' Integer input is divided as floating point; values outside 0 to 255 give components the
        ' SpecularColor getter cannot convert.
        If rgb IsNot Nothing AndAlso rgb.Length >= 3 Then
            _diffuseColor = New Single() {CType(rgb(0) / 255, Single), CType(rgb(1) / 255, Single), CType(rgb(2) / 255, Single), 1}

            If _glReady Then Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Changes the specular color of the scene
    ''' </summary>
    ''' <param name="rgb">3 values representing Red, Green, Blue colors in this order</param>
    ''' <remarks></remarks>
    Public Sub SetSpecularColor(ByVal rgb() As Single)
        ' Components are stored unscaled and are expected in 0 to 1.
        If rgb IsNot Nothing AndAlso rgb.Length >= 3 Then
            _diffuseColor = New Single() {rgb(0), rgb(1), rgb(2), 1}

            If _glReady Then Me.Invalidate()
        End If
    End Sub
#End Region

#Region "Selections Display"

    ''' <summary>
    ''' Gets a Boolean value of whether Both Front and Back facces of a selected object should be rendered
    ''' </summary>
    ''' <value></value>
    ''' <returns>True if selection should show on both sides or False if only facing Normals should show it</returns>
    ''' <remarks></remarks>
    <Category("Selections"), Description("Gets or Sets whether a selection highlights on both sides of a face")> _
Public Property ShowSelectionOnBackside() As Boolean
        Get
            Return _isSnapEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Stores the flag only; no repaint is requested, so the change shows on the next
            ' redraw.
            _isSnapEnabled = value
        End Set
    End Property

#End Region

#Region "Display Options"

    ''' <summary>
    ''' Gets or Sets the Shininess value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets the level of shininess of faces")> _
Public Property Shininess() As Single
        Get
            ' The getter writes the clamped value back, so a stored 200 reads as 128 and stays 128
            ' afterwards. 128 is the largest shininess exponent OpenGL accepts for materials.
            _pointSize = MathHelper.Clamp(_pointSize, 0.0F, 128.0F)
            Return _pointSize
        End Get
        Set(ByVal value As Single)
            ' Stored unclamped; clamping happens only on read.
            _pointSize = value

            If _glReady Then Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the position of the light sources
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets the location of the light source")> _
Public Property LightPosition() As Vector3
        Get
            Return _cameraTarget
        End Get
        Set(ByVal value As Vector3)
            _cameraTarget = value

            If _glReady Then Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Provides the culling conditions for the faces; the default is None. 
    ''' CullMode camer set to either: None, Back, Front and FrontAndBack."/>
    ''' </summary>
    ''' <value>Provides the current cull mode as set in the enumeration</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets the Cull Mode for faces")> _
    Public Property Culling() As Enums.CullMode
        Get
            If _glReady Then Return _cullMode
            Return Enums.CullMode.None
        End Get
        Set(ByVal value As Enums.CullMode)
            ' Before GL is ready, or in the designer, the new value is discarded rather than
            ' deferred, and the getter reports None until GL is ready.
            If Not _glReady Then Exit Property
            If Me.IsInDesignMode Then Exit Property
            Dim oldValue As Enums.CullMode = _cullMode
            _cullMode = value

            'Don’t enable face culling for transparent objects, and when using a Blend Func that depends on the stencil buffer. 
            'Otherwise, you’re likely to get unexpected results.

            If _cullMode <> oldValue AndAlso _glReady Then
                ' This is reached only when the mode differs from the stored one, so setting the
                ' same mode again issues no GL call. These calls act on the GL context current on
                ' the calling thread.
                Select Case _cullMode
                    Case Enums.CullMode.None
                        OpenTK.Graphics.OpenGL.GL.Disable(EnableCap.CullFace)
                    Case Enums.CullMode.Front
                        OpenTK.Graphics.OpenGL.GL.Enable(EnableCap.CullFace)
                        OpenTK.Graphics.OpenGL.GL.CullFace(CullFaceMode.Front)
                    Case Enums.CullMode.Back
                        OpenTK.Graphics.OpenGL.GL.Enable(EnableCap.CullFace)
                        OpenTK.Graphics.OpenGL.GL.CullFace(CullFaceMode.Back)
                    Case Enums.CullMode.FrontAndBack
                        OpenTK.Graphics.OpenGL.GL.Enable(EnableCap.CullFace)
                        OpenTK.Graphics.OpenGL.GL.CullFace(CullFaceMode.FrontAndBack)
                End Select

                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the Near Plane Clip value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets the value of the Near Plane Z value")> _
Public Property NearPlane() As Single
        Get
            ' This default is reported before GL is ready.
            If _camera Is Nothing OrElse Not _glReady Then Return 0.1F
            Return _camera.NearPlane
        End Get
        Set(ByVal value As Single)
            ' Ignored until both the camera and GL exist. Depth precision depends on the far/near
            ' ratio, so moving the near plane toward 0 spreads it thinner.
            If _camera Is Nothing OrElse Not _glReady Then Exit Property
            _camera.NearPlane = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the Far Plane Clip value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets the value of the Far Plane Z value")> _
Public Property FarPlane() As Single
        Get
            ' This default far plane is reported before GL is ready; the setter below is ignored
            ' until then.
            If _camera Is Nothing OrElse Not _glReady Then Return 10000.0F
            Return _camera.FarPlane
        End Get
        Set(ByVal value As Single)
            If _camera Is Nothing OrElse Not _glReady Then Exit Property
            _camera.FarPlane = value
            Me.Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' Gets or Sets the Line Size proportion to the default value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets the Size of Lines")> _
Public Property LineSize() As Single
        Get
            Return AxisLineWidth
        End Get
        Set(ByVal value As Single)
            ' A repaint is requested even before GL is ready.
            AxisLineWidth = value

            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the Point Size proportion to the default value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    <Category("Display"), Description("Gets or Sets the Size of Points")> _
Public Property PointSize() As Single
        Get
            Return ColoredPointSize
        End Get
        Set(ByVal value As Single)
            ColoredPointSize = value

            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the Selection Line Size over the regular lines
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SelectionLineSize() As Single
        Get
            Return UniformLineWidth
        End Get
        Set(ByVal value As Single)
            UniformLineWidth = value

            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the Selection Point Size over the regular points
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SelectionPointSize() As Single
        Get
            Return UniformPointSize
        End Get
        Set(ByVal value As Single)
            UniformPointSize = value

            Me.Invalidate()
        End Set
    End Property


    ''' <summary>
    '''Gets or Sets whether the faces should be rendered
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets whether Faces are to be rendered")> _
Public Property ShowFaces() As Boolean
        Get
            Return _isLoaded
        End Get
        Set(ByVal value As Boolean)
            _isLoaded = value

            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    '''Gets or Sets whether the edges should be rendered
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets whether Lines are to be rendered")> _
    Public Property ShowEdges() As Boolean
        Get
            Return _showGrid
        End Get
        Set(ByVal value As Boolean)
            _showGrid = value

            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    '''Gets or Sets whether the points should be rendered
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets whether Points are to be rendered")> _
    Public Property ShowPoints() As Boolean
        Get
            Return _showAxes
        End Get
        Set(ByVal value As Boolean)
            _showAxes = value

            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "Hit Testing Options"

    ''' <summary>
    ''' Gets or Sets if Faces are considered for Hit Test
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Selections"), Description("Gets or Sets whether Faces are eligible for hit testing")> _
Public Property HitTestFaces() As Boolean
        Get
            Return _showNormals
        End Get
        Set(ByVal value As Boolean)
            _showNormals = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets if Edges are considered for Hit Test
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Selections"), Description("Gets or Sets whether Lines are eligible for hit testing")> _
Public Property HitTestEdges() As Boolean
        Get
            Return _showBounds
        End Get
        Set(ByVal value As Boolean)
            _showBounds = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets if Points are considered for Hit Test
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Selections"), Description("Gets or Sets whether Points are eligible for hit testing")> _
Public Property HitTestPoints() As Boolean
        Get
            Return _useAntialiasing
        End Get
        Set(ByVal value As Boolean)
            _useAntialiasing = value
            Me.Invalidate()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Gets or Sets whether an Origin Triad is displayed in the lower left corner or the viewport
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("Display"), Description("Gets or Sets whether the origin triad is to be shown")> _
Public Property ShowOriginTriad() As Boolean
        Get
            Return _isInitialized
        End Get
        Set(ByVal value As Boolean)
            _isInitialized = value
            Me.Invalidate()
        End Set
    End Property

End Class
End Namespace
