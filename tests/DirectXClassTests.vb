''' <summary>
''' Drives DirectXClass as its Main does (InitializeGraphics, Show, a 500x500 client area), then
''' calls the timer's tick and the key handlers, and reads what the form holds and the Device got.
''' </summary>
Public Class DirectXClassTests : Implements IDisposable
    ' The program loads Texture.jpg three folders above its executable; for this test exe that is tests/.
    Private Shared ReadOnly texturePath As String = Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..", "Texture.jpg"))
    ''' <summary>
    ''' xunit builds a new instance of this class for each test, so each test drives its own form,
    ''' and Dispose closes it afterwards.
    ''' </summary>
    Private ReadOnly form As New DirectXClass()

    ''' <summary>
    ''' Reads a private instance field by reflection, on the form or on a stub object such as the
    ''' Device; a misspelt name gives a NullReferenceException, not a failed assertion.
    ''' </summary>
    Private Function Member(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    ''' <summary>
    ''' Invokes a private instance method of the form with the arguments as given and returns its
    ''' result, for example the Boolean from InitializeGraphics.
    ''' </summary>
    Private Function Run(name As String, ParamArray args As Object()) As Object
        Return GetType(DirectXClass).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Function

    Private Sub Start()
        ' Copies src/Texture.jpg next to tests/ again, overwriting it, because
        ' InitializeGraphicsFailsWithoutTheTexture deletes it and xunit does not fix the order of
        ' tests.
        File.Copy(Path.Combine(Path.GetDirectoryName(texturePath), "..", "src", "Texture.jpg"), texturePath, True)
        Assert.True(CBool(Run("InitializeGraphics")))
        form.Show()
        form.ClientSize = New Drawing.Size(500, 500)
    End Sub

    Private Sub Tick()
        ' Passes the form as the sender, the way the timer's event would.
        Run("tmrAnimation_tick", form, EventArgs.Empty)
    End Sub

    ''' <summary>Each key, held for two ticks and then let go, changes the field by two steps.</summary>
    Private Sub AssertHeldKeys(ParamArray keys As (Key As Keys, Field As String, StepPerTick As Single)())
        ' Start runs once, so each key begins from the value the previous key left: Right takes
        ' fTranslationX from 0 to 0.2, then Left takes it back to 0.
        Start()
        For Each held In keys
            Dim before = CSng(Member(form, held.Field))
            Run("OnKeyDown", New KeyEventArgs(held.Key))
            Tick() : Tick()
            Run("OnKeyUp", New KeyEventArgs(held.Key))
            ' The tick after release must add nothing; the expected value counts only the two
            ' ticks while the key was held.
            Tick()
            Assert.Equal(before + 2 * held.StepPerTick, CSng(Member(form, held.Field)), 4)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    <Fact>
    Public Sub StartDrawsTheTubeOnEachTick()
        Start()
        Tick()
        Assert.Equal(400, DirectCast(Member(Member(form, "vertexBuffer"), "Data"), Array).Length)
        ' A strip of 400 vertices makes 398 triangles, and DrawPrimitives keeps a triangle only if
        ' none of its corners is clipped, so the count also shows the whole tube lies between the
        ' near and far planes.
        Assert.Equal(398, DirectCast(Member(Member(form, "device"), "triangles"), ICollection).Count)
    End Sub

    <Fact>
    Public Sub InitializeGraphicsFailsWithoutTheTexture()
        File.Delete(texturePath)
        Assert.False(CBool(Run("InitializeGraphics")))
    End Sub

    <Fact>
    Public Sub ArrowKeysAndWSMoveTheShape()
        AssertHeldKeys((Keys.Right, "fTranslationX", 0.1F), (Keys.Left, "fTranslationX", -0.1F),
                       (Keys.Up, "fTranslationZ", 0.1F), (Keys.Down, "fTranslationZ", -0.1F),
                       (Keys.W, "fTranslationY", 0.1F), (Keys.S, "fTranslationY", -0.1F))
    End Sub

    <Fact>
    Public Sub DAZXERTurnTheShape()
        AssertHeldKeys((Keys.D, "fRotationY", 5), (Keys.A, "fRotationY", -5),
                       (Keys.Z, "fRotationX", 5), (Keys.X, "fRotationX", -5),
                       (Keys.E, "fRotationZ", 5), (Keys.R, "fRotationZ", -5))
    End Sub

    <Fact>
    Public Sub EscapeAloneClosesTheWindowAndStopsTheTimer()
        Start()
        ' Neither a plain letter nor a non-Latin character may close the form.
        For Each other In {"q"c, ChrW(&H436)}
            Run("OnKeyPress", New KeyPressEventArgs(other))
            Assert.True(form.Created)
        Next
        ' Keys.Escape is 27, the ESC character, so it arrives as the key press Escape makes.
        Run("OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Escape)))
        Assert.False(form.Created)
        Assert.False(DirectCast(Member(form, "tmrAnimation"), Timer).Enabled)
    End Sub

    <Fact>
    Public Sub WorldRotatesAboutXThenYThenZAndTranslatesLast()
        Start()
        ' All six keys stay held for one tick, so each rotation field steps by 5 degrees and each
        ' translation field steps by 0.1.
        For Each key In {Keys.Z, Keys.D, Keys.E, Keys.Right, Keys.W, Keys.Up}
            Run("OnKeyDown", New KeyEventArgs(key))
        Next
        Tick()
        Dim angle = Geometry.DegreeToRadian(5)
        ' With row vectors the product applies from left to right: rotate about X, then Y, then Z,
        ' and translate last.
        Assert.Equal(Matrix.RotationX(angle) * Matrix.RotationY(angle) * Matrix.RotationZ(angle) * Matrix.Translation(0.1F, 0.1F, 0.1F),
                     DirectCast(Member(form, "device"), Device).Transform.World)
    End Sub

    <Fact>
    Public Sub TheTubeClosesWithItsTextureWrappedOnce()
        Start()
        Tick()
        Dim verts = DirectCast(Member(Member(form, "vertexBuffer"), "Data"), CustomVertex.PositionNormalTextured())
        Dim rounded = Function(v As CustomVertex.PositionNormalTextured) {v.Position.X, v.Position.Y, v.Position.Z, v.Tu, v.Tv}.Select(Function(x) CSng(Math.Round(x, 4)))
        ' The first and last sectors must share positions (0,-1,1) and (0,1,1) so the seam closes,
        ' while Tu runs from 0 to 1 so the texture wraps once; Tv is 1 at the bottom and 0 at the
        ' top, and rounding to four places absorbs the sine and cosine error.
        For Each sector In {(Bottom:=verts(0), Top:=verts(1), U:=0F), (Bottom:=verts(398), Top:=verts(399), U:=1F)}
            Assert.Equal({0F, -1F, 1F, sector.U, 1F}, rounded(sector.Bottom))
            Assert.Equal({0F, 1F, 1F, sector.U, 0F}, rounded(sector.Top))
        Next
    End Sub
End Class
