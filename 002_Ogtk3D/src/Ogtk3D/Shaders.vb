Namespace Ogtk3D
    ''' <summary>
    ''' Provides GLSL 1.20 source as shared strings, and the private constructor prevents instances.
    ''' </summary>
    Friend Class Shaders

        ''' <summary>
        ''' Pass through vertex/fragment shader
        ''' </summary>
        Public Shared ReadOnly Property PassThroughVertShaders As String
            Get
                ' Position uses the fixed-function model-view-projection matrix, so the camera
                ' must be loaded through the legacy matrix calls. The alpha of vColor is dropped.
                Return "#version 120

// The camera comes from the fixed-function matrices that the control loads every frame.
attribute vec3 vVertex;
attribute vec4 vColor;

varying vec3 Color;

void main()
{
   gl_Position = gl_ModelViewProjectionMatrix * vec4(vVertex, 1.0);
   Color = vColor.rgb;
}"
            End Get
        End Property
        ''' <summary>
        ''' Writes alpha 1, so every fragment is opaque.
        ''' </summary>
        Public Shared ReadOnly Property PassThroughFragShader As String
            Get
                Return "#version 120

varying vec3 Color;

void main()
{
   gl_FragColor = vec4(Color, 1.0);
}"
            End Get
        End Property

        ''' <summary>
        ''' GLSL basic lighting
        ''' </summary>
        Public Shared ReadOnly Property PerPixelVertShaders As String
            Get
                ' gl_NormalMatrix moves the normal into eye space, where the fragment shader's
                ' light and view vectors live.
                Return "#version 120

attribute vec3 vVertex;
attribute vec3 vNormal;
attribute vec4 vColor;

varying vec3 EyespaceNormal;
varying vec4 Diffuse;

void main()
{
   EyespaceNormal = normalize(gl_NormalMatrix * vNormal);
   gl_Position = gl_ModelViewProjectionMatrix * vec4(vVertex, 1.0);
   Diffuse = vColor;
}"
            End Get
        End Property
        Public Shared ReadOnly Property PerPixelFragShader As String
            Get
                ' Uses Blinn-Phong lighting with the viewer fixed along +z. L is not normalized,
                ' so LightPosition should be a unit vector; the default has length about 1.
                ' Diffuse.a mixes lit and unlit colour. For example, a=1 gives fully lit, a=0
                ' gives the raw colour, and a=0.5 gives half of each.
                Return "#version 120

varying vec3 EyespaceNormal;
varying vec4 Diffuse;

// The control's uniform names are hidden, so these start at the control's own defaults.
uniform vec3 LightPosition = vec3(0.2357, 0.2357, 0.9428);
uniform vec3 AmbientMaterial = vec3(0.2, 0.2, 0.2);
uniform vec3 SpecularMaterial = vec3(0.4, 0.4, 0.4);
uniform float Shininess = 10.0;

void main()
{
   vec3 N = normalize(EyespaceNormal);
   vec3 L = LightPosition;
   vec3 E = vec3(0, 0, 1.0);
   vec3 H = normalize(L + E);

   float df = max(0.0, dot(N, L));
   float sf = max(0.0, dot(N, H));
   sf = pow(sf, Shininess);

   vec3 color = Diffuse.a*(AmbientMaterial + df * Diffuse.rgb + sf * SpecularMaterial)+((1.0-Diffuse.a)* Diffuse.rgb);
   gl_FragColor = vec4(color, 1.0);
}"
            End Get
        End Property
        Private Sub New()

        End Sub
    End Class
End Namespace
