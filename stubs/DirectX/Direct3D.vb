' Stand-in for Managed DirectX's Direct3D (Microsoft.DirectX.Direct3D), a Windows renderer that
' can't be had here. Only the members that DirectXClass calls. The Device keeps what it is given,
' and Present outlines in its window each triangle drawn since BeginScene, over the Clear colour:
' no lighting, texturing or depth test.
Namespace Microsoft.DirectX.Direct3D

    Public Enum DeviceType
        Hardware
    End Enum

    Public Enum CreateFlags
        SoftwareVertexProcessing
    End Enum

    Public Enum SwapEffect
        Discard
    End Enum

    Public Enum DepthFormat
        D16
    End Enum

    Public Enum LightType
        Directional
    End Enum

    Public Enum Cull
        None
    End Enum

    <Flags> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum PrimitiveType
        TriangleStrip
    End Enum

    <Flags> Public Enum VertexFormats
        Position = 2
        Normal = 16
        Texture1 = 256
    End Enum

    Public Enum Usage
        [WriteOnly]
    End Enum

    Public Enum Pool
        [Default]
    End Enum

    Public Enum LockFlags
        None
    End Enum

    Public Class PresentParameters
        Public Windowed As Boolean
        Public SwapEffect As SwapEffect
        Public EnableAutoDepthStencil As Boolean
        Public AutoDepthStencilFormat As DepthFormat
    End Class

    Public Structure Material
        Public Diffuse As Color, Ambient As Color, Specular As Color
    End Structure

    Public Class Light
        Public [Type] As LightType
        Public Diffuse As Color
        Public Direction As Vector3
        Public Enabled As Boolean
    End Class

    Public Class RenderStates
        Public Ambient As Color
        Public CullMode As Cull
        Public Lighting As Boolean
    End Class

    Public Class Transforms
        Public World As Matrix, View As Matrix, Projection As Matrix
    End Class

    Public NotInheritable Class Geometry
        Public Shared Function DegreeToRadian(degree As Single) As Single
            Return CSng(degree * Math.PI / 180)
        End Function
    End Class

    Public NotInheritable Class CustomVertex
        Public Structure PositionNormalTextured
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture1
            Public Position As Vector3, Normal As Vector3, Tu As Single, Tv As Single

            Public Sub New(pos As Vector3, nor As Vector3, u As Single, v As Single)
                Position = pos : Normal = nor : Tu = u : Tv = v
            End Sub
        End Structure
    End Class

    Public Class VertexBuffer
        Friend ReadOnly Data As Array

        Public Sub New(typeVertexType As Type, numVerts As Integer, device As Device, usage As Usage, vertexFormat As VertexFormats, pool As Pool)
            Data = Array.CreateInstance(typeVertexType, numVerts)
        End Sub

        ''' <summary>Copies the vertices in at a byte offset, as the real buffer takes it.</summary>
        Public Sub SetData(data As Object, lockAtOffset As Integer, flags As LockFlags)
            Dim vertices = DirectCast(data, Array)
            vertices.CopyTo(Me.Data, lockAtOffset \ System.Runtime.InteropServices.Marshal.SizeOf(Me.Data.GetType().GetElementType()))
        End Sub
    End Class

    Public Class Texture
        Friend ReadOnly Image As Image

        Friend Sub New(picture As Image)
            Image = picture
        End Sub
    End Class

    Public NotInheritable Class TextureLoader
        ''' <summary>Reads the file as an image; a Windows path's backslashes are taken as separators.</summary>
        Public Shared Function FromFile(device As Device, srcFile As String) As Texture
            Try
                Return New Texture(Image.FromFile(srcFile.Replace("\"c, Path.DirectorySeparatorChar)))
            Catch e As Exception
                Throw New DirectXException("Can't load the texture " & srcFile, e)
            End Try
        End Function
    End Class

    Public Class Device
        Public Material As Material
        Public ReadOnly Lights As Light() = Enumerable.Range(0, 8).Select(Function(i) New Light()).ToArray()
        Public ReadOnly RenderState As New RenderStates()
        Public ReadOnly Transform As New Transforms()
        Public VertexFormat As VertexFormats
        Private ReadOnly window As Control
        Private ReadOnly textures(7) As Texture
        Private streamSource As VertexBuffer
        Private clearColor As Color
        Private ReadOnly triangles As New List(Of PointF())

        ''' <summary>
        ''' Only the window is kept; the adapter, device type, creation flags and presentation
        ''' parameters are ignored, so nothing about them is checked here as a real device would on
        ''' creation.
        ''' </summary>
        Public Sub New(adapter As Integer, deviceType As DeviceType, renderWindow As Control, behaviorFlags As CreateFlags, ParamArray presentationParameters As PresentParameters())
            window = renderWindow
        End Sub

        ''' <summary>
        ''' Only the Target flag has an effect here, setting the colour Present fills with; zdepth,
        ''' stencil and the ZBuffer flag are ignored because this stub keeps no depth or stencil
        ''' buffer, unlike a real device.
        ''' </summary>
        Public Sub Clear(flags As ClearFlags, color As Color, zdepth As Single, stencil As Integer)
            If flags.HasFlag(ClearFlags.Target) Then clearColor = color
        End Sub

        Public Sub BeginScene()
            triangles.Clear()
        End Sub

        ''' <summary>
        ''' Empty in this stub; the triangles DrawPrimitives gathered stay until the next
        ''' BeginScene.
        ''' </summary>
        Public Sub EndScene()
        End Sub

        ''' <summary>
        ''' The texture is stored but never read when drawing, unlike a real device, which samples
        ''' it.
        ''' </summary>
        Public Sub SetTexture(stage As Integer, texture As Texture)
            textures(stage) = texture
        End Sub

        ''' <summary>
        ''' offsetInBytes is ignored, so vertices are always read from the buffer's first element,
        ''' unlike the real device, which starts the stream at that offset.
        ''' </summary>
        Public Sub SetStreamSource(streamNumber As Integer, streamData As VertexBuffer, offsetInBytes As Integer)
            streamSource = streamData
        End Sub

        ''' <summary>
        ''' Takes each triangle of the strip through World x View x Projection to the window's client
        ''' area; triangle k uses vertices startVertex+k to startVertex+k+2. A triangle with a corner
        ''' outside the near and far planes is left out.
        ''' </summary>
        Public Sub DrawPrimitives(primitiveType As PrimitiveType, startVertex As Integer, primitiveCount As Integer)
            ' primitiveType, Material, Lights and RenderState are not read, so every call is
            ' treated as a triangle strip and nothing is lit or culled.
            Dim m = Transform.World.Value * Transform.View.Value * Transform.Projection.Value
            Dim size = window.ClientSize
            Dim screen(startVertex + primitiveCount + 1) As PointF, clipped(screen.Length - 1) As Boolean
            For i = startVertex To startVertex + primitiveCount + 1
                Dim p = CType(streamSource.Data.GetValue(i), CustomVertex.PositionNormalTextured).Position
                Dim v = Vector4.Transform(New Vector4(p.X, p.Y, p.Z, 1), m)
                clipped(i) = v.Z < 0 OrElse v.Z > v.W
                screen(i) = New PointF((v.X / v.W + 1) / 2 * size.Width, (1 - v.Y / v.W) / 2 * size.Height)
            Next
            For k = startVertex To startVertex + primitiveCount - 1
                If Not (clipped(k) OrElse clipped(k + 1) OrElse clipped(k + 2)) Then triangles.Add({screen(k), screen(k + 1), screen(k + 2)})
            Next
        End Sub

        Public Sub Present()
            Using frame As New Bitmap(window.ClientSize.Width, window.ClientSize.Height), canvas = Graphics.FromImage(frame)
                canvas.Clear(clearColor)
                For Each triangle In triangles
                    canvas.DrawPolygon(Pens.White, triangle)
                Next
                Using screen = window.CreateGraphics()
                    screen.DrawImage(frame, 0, 0)
                End Using
            End Using
        End Sub
    End Class

End Namespace
