' Shows a lit, textured open cylinder in a Direct3D window and moves it with the keyboard. Main
' creates the form, calls InitializeGraphics to build the device and texture and start the timer,
' then shows the form and pumps messages until it is gone. Key down and key up events set and
' clear one flag per key. On each 10 ms timer tick, the held flags become translation and rotation
' steps, the vertex buffer is rebuilt and a frame is drawn. OnPaint also rebuilds and draws, so
' the device must exist before the form is shown.
Option Strict On
Option Explicit On 

Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Windows.Forms

Partial Public Class DirectXClass : Inherits Windows.Forms.Form
    Private device As Device
    Private vertexBuffer As VertexBuffer
    Private tmrAnimation As New Timer
    ''' <summary>
    ''' Each flag is True only while its key is held; OnKeyDown sets it and OnKeyUp clears it.
    ''' </summary>
    Private boolUp As Boolean, boolDown As Boolean, boolRight As Boolean, boolLeft As Boolean
    Private boolW As Boolean, boolS As Boolean, boolD As Boolean, boolA As Boolean, boolZ As Boolean, boolX As Boolean, boolE As Boolean, boolR As Boolean
    ''' <summary>
    ''' Offsets in world units, changed by 0.1 per tick while a key is held.
    ''' </summary>
    Private fTranslationX As Single, fTranslationY As Single, fTranslationZ As Single
    ''' <summary>
    ''' Angles in degrees, changed by 5 per tick; they are never wrapped and can grow without limit.
    ''' </summary>
    Private fRotationX As Single, fRotationY As Single, fRotationZ As Single
    ''' <summary>
    ''' Gives 400 vertices and 398 strip triangles, with each sector contributing one bottom and one
    ''' top vertex.
    ''' </summary>
    Private intSectors As Integer = 200
    Private texture As Texture
    Private Function InitializeGraphics() As Boolean
        Try
            Dim presentParams As PresentParameters = New PresentParameters()
            presentParams.Windowed = True
            presentParams.SwapEffect = SwapEffect.Discard
            presentParams.EnableAutoDepthStencil = True
            ' The automatic 16-bit depth buffer is what Render clears with ClearFlags.ZBuffer.
            presentParams.AutoDepthStencilFormat = DepthFormat.D16

            Me.device = New Device( _
                    0, _
                   DeviceType.Hardware, _
                         Me, _
                         CreateFlags.SoftwareVertexProcessing, _
                         presentParams)

            ' The texture file is resolved three folders above the startup folder, so a missing
            ' file throws here and makes the function return False.
            Me.texture = TextureLoader.FromFile(device, Application.StartupPath & "\..\..\..\Texture.jpg")

            AddHandler tmrAnimation.Tick, AddressOf tmrAnimation_tick
            tmrAnimation.Interval = 10
            tmrAnimation.Enabled = True
            Return True
        Catch dxe As DirectXException
            ' Only DirectXException is caught here; any other exception reaches Main.
            Return False
        End Try
    End Function

    Private Sub InitializeVertexes()
        ' An open tube: each sector adds a bottom and a top vertex. The last sector comes back to
        ' the angle of the first, so the tube closes and the texture wraps around it once.
        vertexBuffer = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), intSectors * 2, device, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Default)
        Dim verts(intSectors * 2 - 1) As CustomVertex.PositionNormalTextured
        For i As Integer = 0 To intSectors - 1
            ' For i = 50, u = 50 / 199 ≈ 0.251, the angle is about 1.58 rad, and the normal is
            ' about (1, 0, -0.008), which points along +X.
            Dim u As Single = CSng(i / (intSectors - 1))
            Dim normal As New Vector3(CSng(Math.Sin(2 * Math.PI * u)), 0, CSng(Math.Cos(2 * Math.PI * u)))
            ' The bottom vertex (y = -1) gets v = 1 and the top vertex gets v = 0, so the image
            ' stands upright on the side.
            verts(2 * i) = New CustomVertex.PositionNormalTextured(New Vector3(normal.X, -1, normal.Z), normal, u, 1)
            verts(2 * i + 1) = New CustomVertex.PositionNormalTextured(New Vector3(normal.X, 1, normal.Z), normal, u, 0)
        Next
        ' This runs on every tick and every paint, so each call replaces the buffer with a new
        ' one.
        vertexBuffer.SetData(verts, 0, LockFlags.None)
    End Sub

    Private Sub SetupLights()
        Dim mtrlObj As Material
        ' The light and material are set again inside every frame, so changes to them take effect
        ' on the next Render.
        mtrlObj.Diffuse = System.Drawing.Color.Yellow
        mtrlObj.Ambient = System.Drawing.Color.White
        mtrlObj.Specular = System.Drawing.Color.Red
        device.Material = mtrlObj

        device.Lights(0).Type = LightType.Directional
        device.Lights(0).Diffuse = System.Drawing.Color.White
        device.Lights(0).Direction = New Vector3(5, 0, 5)
        device.Lights(0).Enabled = True
        device.RenderState.Ambient = System.Drawing.Color.Gray
    End Sub

    Private Sub Render()
        ' With culling off, the inside of the open tube is drawn as well.
        device.RenderState.CullMode = Cull.None
        device.RenderState.Lighting = True

        device.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, System.Drawing.Color.Black, 1.0F, 0)
        device.BeginScene()
        SetupLights()

        device.SetTexture(0, texture)


        ' With row vectors, the rotations apply in X, Y, Z order about the tube's own centre, and
        ' the translation comes last, so movement follows the fixed world axes whatever the
        ' rotation.
        device.Transform.World = _
                 Matrix.RotationX(Geometry.DegreeToRadian(fRotationX))
        device.Transform.World *= _
              Matrix.RotationY(Geometry.DegreeToRadian(fRotationY))
        device.Transform.World *= _
             Matrix.RotationZ(Geometry.DegreeToRadian(fRotationZ))

        device.Transform.World *= _
              Matrix.Translation(fTranslationX, fTranslationY, fTranslationZ)


        ' The camera sits 3 up and 5 back, looking at the origin with +Y as up.
        device.Transform.View = Matrix.LookAtLH(New Vector3(0, 3, -5), New Vector3(0, 0, 0), New Vector3(0, 1, 0))

        ' A 45° field of view and aspect 1 match the 500 × 500 client size set in Main; depth is
        ' clipped to 1–100.
        device.Transform.Projection = Matrix.PerspectiveFovLH((CSng(Math.PI) / 4), 1.0F, 1.0F, 100.0F)
        'Rendering something that has to be seen from both sides.

        device.SetStreamSource(0, vertexBuffer, 0)
        device.VertexFormat = CustomVertex.PositionNormalTextured.Format
        ' A triangle strip needs vertex count − 2 primitives: 400 − 2 = 398 here.
        device.DrawPrimitives(PrimitiveType.TriangleStrip, 0, (intSectors * 2) - 2)

        device.EndScene()
        device.Present()
    End Sub




    Private Sub tmrAnimation_tick(ByVal sender As Object, ByVal e As EventArgs)
        ' If both keys of a pair are held, their steps cancel out within the tick.
        If boolUp Then
            fTranslationZ += 0.1F
        End If
        If boolDown Then
            fTranslationZ -= 0.1F
        End If
        If boolRight Then
            fTranslationX += 0.1F
        End If
        If boolLeft Then
            fTranslationX -= 0.1F
        End If
        If boolW Then
            fTranslationY += 0.1F
        End If
        If boolS Then
            fTranslationY -= 0.1F
        End If

        If boolD Then
            fRotationY += 5
        End If
        If boolA Then
            fRotationY -= 5
        End If
        If boolZ Then
            fRotationX += 5
        End If
        If boolX Then
            fRotationX -= 5
        End If
        If boolE Then
            fRotationZ += 5
        End If
        If boolR Then
            fRotationZ -= 5
        End If

        ' Rebuilding before Render means a change to intSectors takes effect on the next frame.
        InitializeVertexes()
        Render()
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        InitializeVertexes()
        Render()
    End Sub
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' The Escape character code 27 equals Keys.Escape, so the two can be compared as integers.
        If Convert.ToInt32(e.KeyChar) = Keys.Escape Then
            Me.Close()
        End If
    End Sub
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' KeyValue is the key code, so letters match whatever the Shift or Caps Lock state.
        Select Case e.KeyValue
            Case Keys.Up
                boolUp = True
            Case Keys.Down
                boolDown = True
            Case Keys.Right
                boolRight = True
            Case Keys.Left
                boolLeft = True
            Case Keys.W
                boolW = True
            Case Keys.S
                boolS = True
            Case Keys.D
                boolD = True
            Case Keys.A
                boolA = True
            Case Keys.Z
                boolZ = True
            Case Keys.X
                boolX = True
            Case Keys.E
                boolE = True
            Case Keys.R
                boolR = True
        End Select
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyValue
            Case Keys.Up
                boolUp = False
            Case Keys.Down
                boolDown = False
            Case Keys.Right
                boolRight = False
            Case Keys.Left
                boolLeft = False
            Case Keys.W
                boolW = False
            Case Keys.S
                boolS = False
            Case Keys.D
                boolD = False
            Case Keys.A
                boolA = False
            Case Keys.Z
                boolZ = False
            Case Keys.X
                boolX = False
            Case Keys.E
                boolE = False
            Case Keys.R
                boolR = False
        End Select
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Stopping the timer keeps ticks from rendering while the form is closing.
        tmrAnimation.Enabled = False
    End Sub

    Public Shared Sub Main()
        Dim Form1 = New DirectXClass()
        ' The device is created before Show, and on failure the form is never shown.
        If Form1.InitializeGraphics() = False Then
            MessageBox.Show("Can't initialize Direct3D")
            Return
        Else
            Form1.Show()
            Form1.ClientSize = New System.Drawing.Size(500, 500)
            Form1.Text = "DirectX lessons -- www.dralerix.com"
            ' Hand-pumped loop that ends once the closed form is no longer Created; the timer
            ' drives frames inside DoEvents.
            While Form1.Created
                Application.DoEvents()
            End While
        End If
    End Sub

End Class
