Imports System.IO
Imports System.Reflection

''' <summary>
''' Tests begin behind the trial check (PROJECT.md decision 1). API:
'''   TestStart.Begin() As MainForm
'''       Fresh GameData objects, then shows a new MainForm. Its Load handler runs as the code does and
'''       stops at the trial key line (CLng of the zero key: InvalidCastException, expected here). The
'''       test's own call then sets GameData.Save to the data file's number and the rest of frm_load's
'''       steps run (data, images, sounds, the same number compare, InitTables, every controller handed
'''       to MainForm's WithEvents fields so its Handles clauses join them, CreateScreens, exitReadForm).
'''       Returns the form at the title ("はじめから"/"つづきから").
'''   TestStart.NewGame(form, Optional name = "テスト", Optional prologue = False)
'''       Title "はじめから" -> GameInitializer: types the name, 決定. Without the prologue the port opens.
'''   TestStart.Finish(form)             closes (frm_closing/frm_closed run) and disposes the form.
'''   TestStart.Field(obj, "name")       reads a private field/property (WithEvents fields: "cCity"...).
'''   TestStart.SetField(obj, "name", v) writes one (WithEvents: through the property, so Handles join).
'''   TestStart.CallPrivate(obj, "name", args...) calls a private method/handler and returns its result.
'''   TestStart.Raise(obj, "EventName", args...) raises obj's event as obj would (its handlers, e.g.
'''       MainForm's Handles clauses, run).
'''   TestStart.KeyLineError             the exception the Load handler stopped with (last Begin).
''' Use <Apartment(ApartmentState.STA)> on fixtures that make forms.
''' </summary>
Public Module TestStart

    Public KeyLineError As Exception

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Function Begin() As MainForm
        Call CopyDataBesideStartup()
        Call FreshGameData()

        Dim f As New MainForm
        KeyLineError = Nothing
        ' .NET throws the Load handler's exception out of Show; Mono hands it to ThreadException.
        Dim onThread As Threading.ThreadExceptionEventHandler = Sub(s, e) KeyLineError = e.Exception
        AddHandler Application.ThreadException, onThread
        Try
            f.Show()
        Catch ex As Exception
            KeyLineError = ex
        Finally
            RemoveHandler Application.ThreadException, onThread
        End Try
        ' Load stops at the key line: GameData.Save exists with no number, nothing after it ran.
        If KeyLineError Is Nothing OrElse Not TypeOf Unwrap(KeyLineError) Is InvalidCastException Then
            Throw New InvalidOperationException("MainForm.frm_load did not stop at the trial key line", KeyLineError)
        End If
        If Not f.Visible Then f.Visible = True

        Dim title As LoadingScreen = DirectCast(Field(f, "cTitle"), LoadingScreen)

        ' ---- the rest of frm_load, behind the check ----
        title.readMessage("ゲームデータ読み込み")
        GameData.Index.LoadGameData("体験版 王国見聞録")
        ' The test's own call: the exe's number is the data file's number.
        GameData.Save.SetValue(GameData.Index.GetStoredCount())

        title.readMessage("画像データ読み込み")
        Dim gcr As New TitleScreen()
        If Not gcr.readStart() Then Throw New InvalidOperationException("images")

        title.readMessage("サウンドデータ読み込み")
        Dim scr As New SoundLoader()
        If Not scr.LoadSoundSet() Then Throw New InvalidOperationException("sound pack Data/krpesoundtrial.yrt missing")
        GameData.Books.BgmVolume = CInt(GameData.Sound("bgm"))
        GameData.Books.SeVolume = CInt(GameData.Sound("se"))

        If GameData.Save.GetValue() <> GameData.Index.GetStoredCount() Then
            Throw New InvalidOperationException("data number compare failed")
        End If
        title.readMessage("画面構築")
        GameData.InitTables()
        SetField(f, "cGameInit", New GameInitializer(f))
        SetField(f, "cSaveLoad", New SaveLoadPanel(f))
        SetField(f, "cJouney", New VoyageView(f))
        SetField(f, "cOpening", New IntroScene(f))
        SetField(f, "cMngCave", New CaveScreen(f))
        SetField(f, "cCaveBattle", New BattleScreen(f))
        SetField(f, "cNavalBattle", New NavalBattleScreen(f))
        Dim city As New PortController()
        SetField(f, "cCity", city)
        city.CreateScreens(f)

        title.exitReadForm()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Title "はじめから" → new game screen: name typed, 決定 (prologue off: the port opens).</summary>
    Public Sub NewGame(ByVal f As MainForm, Optional ByVal name As String = "テスト", Optional ByVal prologue As Boolean = False)
        Dim title As Object = Field(f, "cTitle")
        CallPrivate(title, "cNewGame_Clicked", 0)
        Dim init As Object = Field(f, "cGameInit")
        DirectCast(Field(init, "txtName"), TextBox).Text = name
        DirectCast(Field(init, "chkOpening"), CellControl).Checked = prologue
        CallPrivate(init, "cOK_Clicked", 0)
        Application.DoEvents()
    End Sub

    Public Sub Finish(ByVal f As MainForm)
        If f Is Nothing Then Exit Sub
        Try
            f.Close()
        Catch
        End Try
        f.Dispose()
    End Sub

    Public Function Field(ByVal obj As Object, ByVal name As String) As Object
        Dim t As Type = obj.GetType()
        Do While t IsNot Nothing
            Dim p As PropertyInfo = t.GetProperty(name, Flags Or BindingFlags.DeclaredOnly)
            If p IsNot Nothing Then Return p.GetValue(obj, Nothing)
            Dim fi As FieldInfo = t.GetField(name, Flags Or BindingFlags.DeclaredOnly)
            If fi Is Nothing Then fi = t.GetField("_" & name, Flags Or BindingFlags.DeclaredOnly)
            If fi IsNot Nothing Then Return fi.GetValue(obj)
            t = t.BaseType
        Loop
        Throw New MissingMemberException(obj.GetType().Name, name)
    End Function

    Public Sub SetField(ByVal obj As Object, ByVal name As String, ByVal value As Object)
        Dim t As Type = obj.GetType()
        Do While t IsNot Nothing
            ' WithEvents fields are properties: setting them hooks the Handles clauses
            Dim p As PropertyInfo = t.GetProperty(name, Flags Or BindingFlags.DeclaredOnly)
            If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(obj, value, Nothing) : Exit Sub
            Dim fi As FieldInfo = t.GetField(name, Flags Or BindingFlags.DeclaredOnly)
            If fi IsNot Nothing Then fi.SetValue(obj, value) : Exit Sub
            t = t.BaseType
        Loop
        Throw New MissingMemberException(obj.GetType().Name, name)
    End Sub

    Public Function CallPrivate(ByVal obj As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim t As Type = obj.GetType()
        Do While t IsNot Nothing
            For Each m As MethodInfo In t.GetMethods(Flags Or BindingFlags.DeclaredOnly)
                If m.Name = name AndAlso m.GetParameters().Length = args.Length Then
                    Try
                        Return m.Invoke(obj, args)
                    Catch ex As TargetInvocationException
                        Throw ex.InnerException
                    End Try
                End If
            Next
            t = t.BaseType
        Loop
        Throw New MissingMethodException(obj.GetType().Name, name)
    End Function

    Public Sub Raise(ByVal obj As Object, ByVal eventName As String, ByVal ParamArray args() As Object)
        ' VB keeps each event's handlers in the field <EventName>Event
        Dim d As [Delegate] = DirectCast(Field(obj, eventName & "Event"), [Delegate])
        If d Is Nothing Then Exit Sub
        Try
            d.DynamicInvoke(args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub

    Private Function Unwrap(ByVal ex As Exception) As Exception
        Do While TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing
            ex = ex.InnerException
        Loop
        Return ex
    End Function

    ' Each Begin starts from new game objects (frm_closed sets Images to Nothing; tables and data
    ' would otherwise be added twice).
    Private Sub FreshGameData()
        GameData.Save = Nothing
        GameData.Images = New ImageStore
        GameData.Thumbnails = New ImageStore
        GameData.Books = New SoundBank
        GameData.Table = New TableBuilder
        GameData.Sound = New GameSettings
        GameData.Player = New EquipmentManager
        GameData.Master = New CaveState
        GameData.CurrentVoyage = New Squad
        GameData.Text = New GameState
        GameData.Progress = New PartyRoster
        GameData.Index = New GameDataLoader
        ' The old placeholders (the sea is 5000x3000) live in native memory: free them now.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ' The code reads Application.StartupPath & "\Data\...". If the runner's folder is not the test
    ' output folder, put the data files there too.
    Private Sub CopyDataBesideStartup()
        Dim src As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
        Dim dst As String = Path.Combine(Application.StartupPath, "Data")
        If Not Directory.Exists(src) Then Exit Sub
        If String.Equals(Path.GetFullPath(src).TrimEnd("/"c, "\"c), Path.GetFullPath(dst).TrimEnd("/"c, "\"c)) Then Exit Sub
        Directory.CreateDirectory(dst)
        For Each fn As String In Directory.GetFiles(src)
            Dim target As String = Path.Combine(dst, Path.GetFileName(fn))
            If Not File.Exists(target) OrElse New FileInfo(target).Length <> New FileInfo(fn).Length Then File.Copy(fn, target, True)
        Next
    End Sub

End Module
