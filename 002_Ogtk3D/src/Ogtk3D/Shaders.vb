Namespace Ogtk3D
    Friend Class Shaders

        ''' <summary>
        ''' Pass through vertex/fragment shader
        ''' </summary>
        Public Shared ReadOnly Property PassThroughVertShaders As String
            Get
                Return "#version 110

//layout(location = 0)in vec3 in_position;
//layout(location = 2)in lowp vec4 in_color;
in vec3 in_position;
in vec4 in_color;

uniform mat4 projection_matrix;
uniform mat4 modelview_matrix;

out vec3 Color;

void main()
{
   gl_Position = (projection_matrix*modelview_matrix) * vec4(in_position,1.0);
   Color = in_color.rgb;
}"
            End Get
        End Property
        Public Shared ReadOnly Property PassThroughFragShader As String
            Get
                Return "#version 110

in vec3 Color;
out vec4 FragColor;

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
                Return "#version 330

precision highp float;
precision highp vec4;
precision highp vec3;
// precision mediump float;

layout(location = 0)in vec3 in_position;
layout(location = 1)in vec3 in_normal;
layout(location = 2)in lowp vec4 in_color;

uniform mat4 projection_matrix;
uniform mat4 modelview_matrix;

// out vec3 EyespaceNormal;
out vec3 EyespaceNormal;
// out vec3 Diffuse;
out vec4 Diffuse;

void main()
{
   EyespaceNormal = (normalize(modelview_matrix * vec4(in_normal,0.0))).xyz;
   gl_Position = (projection_matrix*modelview_matrix) * vec4(in_position,1.0);
   Diffuse = in_color.rgba;
}"
            End Get
        End Property
        Public Shared ReadOnly Property PerPixelFragShader As String
            Get
                Return "#version 330

// precision highp float;
// precision highp vec4;
// precision highp vec3;
// precision mediump float;
// precision lowp float;

in vec3 EyespaceNormal;
// in vec3 Diffuse;
in vec4 Diffuse;
out vec4 FragColor;

uniform vec3 LightPosition;
uniform vec3 AmbientMaterial;
uniform vec3 SpecularMaterial;
uniform float Shininess;

void main()
{
   vec3 N = EyespaceNormal;
   // vec3 L = normalize(LightPosition);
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
