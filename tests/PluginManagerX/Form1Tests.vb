Imports Microsoft.Win32
Imports Paint.Net_Plugin_Manager_X

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Form1 run as a user runs it: an editor folder named by TARGETDIR (or the config file) and a
''' working folder, each with FileTypes and Effects.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own fresh editor and
    ''' working folders under the temp path.
    ''' </summary>
    Private ReadOnly editor As String = MakeFolder()
    Private ReadOnly working As String = MakeFolder()
    Private ReadOnly savedDirectory As String = Environment.CurrentDirectory
    ''' <summary>
    ''' Field initializers run before the constructor body, so this reads the registry value before
    ''' the test overwrites it; it is Nothing when the value or key is absent.
    ''' </summary>
    Private ReadOnly savedTarget As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Paint.NET", "TARGETDIR", Nothing)

    ''' <summary>
    ''' The fixture gives one installed file type (a.dll), two installed effects (b.dll, c.dll) and
    ''' one available file type (d.dll). Empty files are enough because the tests check only names
    ''' and locations.
    ''' </summary>
    Public Sub New()
        File.WriteAllText(Path.Combine(editor, "FileTypes", "a.dll"), "")
        File.WriteAllText(Path.Combine(editor, "Effects", "b.dll"), "")
        File.WriteAllText(Path.Combine(editor, "Effects", "c.dll"), "")
        File.WriteAllText(Path.Combine(working, "FileTypes", "d.dll"), "")
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Paint.NET", "TARGETDIR", editor)
        ' Form1 reads available plugins relative to the current directory, so pointing it at the
        ' working folder makes d.dll available.
        Environment.CurrentDirectory = working
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = savedDirectory
        ' Restores the old value only when one existed before the test.
        If savedTarget IsNot Nothing Then Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Paint.NET", "TARGETDIR", savedTarget)
    End Sub

    ''' <summary>
    ''' Both subfolders are created so every test starts with all four plugin folders present.
    ''' </summary>
    Private Shared Function MakeFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "FileTypes"))
        Directory.CreateDirectory(Path.Combine(folder, "Effects"))
        Return folder
    End Function

    Private Shared Function Part(Of T)(ByVal form As Form1, ByVal name As String) As T
        ' VB exposes WithEvents control fields as properties, so the designer's controls are
        ' reached by name through a non-public instance property. A wrong name makes GetProperty
        ' return Nothing and the call throw.
        Return CType(GetType(Form1).GetProperty(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(form, Nothing), T)
    End Function

    Private Shared Function Items(ByVal form As Form1, ByVal name As String) As String
        Dim list As New List(Of String)
        For Each item As Object In Part(Of ListBox)(form, name).Items
            list.Add(item.ToString())
        Next
        ' Sorting makes the result independent of the order in which the directory lists files. An
        ' empty list gives "".
        list.Sort()
        Return String.Join(",", list.ToArray())
    End Function

    ''' <summary>Closes the next modal box once it shows and keeps its title.</summary>
    Private Shared Function CloseNextBox() As Func(Of String)
        ' Both lambdas capture title. It stays Nothing when no modal form ever appears.
        Dim title As String = Nothing
        Dim timer As New Timer()
        timer.Interval = 100
        AddHandler timer.Tick, Sub()
                                   ' WinForms timer ticks run in the UI message loop, which keeps
                                   ' running inside a modal loop. Copying OpenForms first keeps
                                   ' Close from changing the collection while it is enumerated.
                                   For Each open As Form In New ArrayList(Application.OpenForms)
                                       If open.Modal Then
                                           ' Stopping before Close keeps a later tick from
                                           ' handling the same box again.
                                           timer.Stop()
                                           title = open.Text
                                           open.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        ' The caller reads the title through this getter after the blocking call has returned.
        Return Function() title
    End Function

    Private Shared Sub MoveSelected(ByVal form As Form1, ByVal list As String, ByVal item As String, ByVal button As String)
        Part(Of ListBox)(form, list).SelectedItem = item
        ' PerformClick raises Click synchronously, so any file move is done before the next
        ' assert.
        Part(Of Button)(form, button).PerformClick()
    End Sub

    <Fact>
    Public Sub TheListsAndCountsAtLoad()
        Dim form As New Form1()
        ' Show raises Load, which fills the lists; constructing the form alone does not.
        form.Show()
        Assert.Equal("a.dll", Items(form, "ListBox1"))
        Assert.Equal("b.dll,c.dll", Items(form, "ListBox2"))
        Assert.Equal("", Items(form, "ListBox3"))
        Assert.Equal("d.dll", Items(form, "ListBox4"))
        ' Each group box title carries its list's count, e.g. one file in editor FileTypes gives
        ' "File Types Installed = 1".
        Assert.Equal("File Types Installed = 1", Part(Of GroupBox)(form, "GroupBox1").Text)
        Assert.Equal("Effects Installed = 2", Part(Of GroupBox)(form, "GroupBox3").Text)
        Assert.Equal("Effects Available = 0", Part(Of GroupBox)(form, "GroupBox2").Text)
        Assert.Equal("File Types Available = 1", Part(Of GroupBox)(form, "GroupBox4").Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub TheArrowsMoveFileTypesAndEffectsBothWays()
        Dim form As New Form1()
        form.Show()
        ' With nothing selected, the arrow moves nothing.
        Part(Of Button)(form, "fileun").PerformClick()
        Assert.Equal("a.dll", Items(form, "ListBox1"))

        ' a.dll moves from the editor to the working folder, and the available count goes from 1
        ' to 2.
        MoveSelected(form, "ListBox1", "a.dll", "fileun")
        Assert.True(File.Exists(Path.Combine(working, "FileTypes", "a.dll")))
        Assert.False(File.Exists(Path.Combine(editor, "FileTypes", "a.dll")))
        Assert.Equal("a.dll,d.dll", Items(form, "ListBox4"))
        Assert.Equal("File Types Available = 2", Part(Of GroupBox)(form, "GroupBox4").Text)

        MoveSelected(form, "ListBox4", "d.dll", "filein")
        Assert.True(File.Exists(Path.Combine(editor, "FileTypes", "d.dll")))
        Assert.Equal("d.dll", Items(form, "ListBox1"))

        MoveSelected(form, "ListBox2", "c.dll", "effectun")
        Assert.True(File.Exists(Path.Combine(working, "Effects", "c.dll")))
        Assert.Equal("c.dll", Items(form, "ListBox3"))
        Assert.Equal("Effects Available = 1", Part(Of GroupBox)(form, "GroupBox2").Text)

        MoveSelected(form, "ListBox3", "c.dll", "effectin")
        Assert.True(File.Exists(Path.Combine(editor, "Effects", "c.dll")))
        Assert.Equal("b.dll,c.dll", Items(form, "ListBox2"))
        form.Close()
    End Sub

    <Fact>
    Public Sub AChoiceInAnotherListReplacesTheFirstAndItsArrowMovesIt()
        Dim form As New Form1()
        form.Show()
        Part(Of ListBox)(form, "ListBox1").SelectedItem = "a.dll"
        ' Only the most recent selection counts, so filein moves d.dll and a.dll stays installed.
        MoveSelected(form, "ListBox4", "d.dll", "filein")
        Assert.True(File.Exists(Path.Combine(editor, "FileTypes", "d.dll")))
        Assert.Equal("a.dll,d.dll", Items(form, "ListBox1"))
        form.Close()
    End Sub

    <Fact>
    Public Sub APluginThatCannotMoveStaysAndTheUserIsTold()
        ' With a.dll already in the working folder the move fails, so the form must show an
        ' "Error" box and leave both lists unchanged.
        File.WriteAllText(Path.Combine(working, "FileTypes", "a.dll"), "")
        Dim form As New Form1()
        form.Show()
        ' The box blocks inside the click, so the closer must be started before it.
        Dim shown As Func(Of String) = CloseNextBox()
        MoveSelected(form, "ListBox1", "a.dll", "fileun")
        Assert.Equal("Error", shown())
        Assert.True(File.Exists(Path.Combine(editor, "FileTypes", "a.dll")))
        Assert.Equal("a.dll", Items(form, "ListBox1"))
        Assert.Equal("a.dll,d.dll", Items(form, "ListBox4"))
        form.Close()
    End Sub

    <Fact>
    Public Sub AWorkingFolderWithoutPluginFoldersListsNothingAvailable()
        ' The Empty folder has no FileTypes or Effects folder, so the available lists come out
        ' empty while the installed lists still load.
        Directory.CreateDirectory(Path.Combine(working, "Empty"))
        Environment.CurrentDirectory = Path.Combine(working, "Empty")
        Dim form As New Form1()
        form.Show()
        Assert.Equal("b.dll,c.dll", Items(form, "ListBox2"))
        Assert.Equal("", Items(form, "ListBox3"))
        Assert.Equal("", Items(form, "ListBox4"))
        form.Close()
    End Sub

    <Fact>
    Public Sub WithoutTargetDirTheConfigFileNamesTheEditorsFolder()
        ' The False argument means no exception if the value is absent. Dispose puts any saved
        ' value back.
        Registry.LocalMachine.OpenSubKey("SOFTWARE\Paint.NET", True).DeleteValue("TARGETDIR", False)
        Directory.CreateDirectory(Path.Combine(working, "Config"))
        File.WriteAllText(Path.Combine(working, "Config", "installationfolder.txt"), editor & vbCrLf)
        ' The "Notice!" box shows during load, so the closer starts before Show.
        Dim notice As Func(Of String) = CloseNextBox()
        Dim form As New Form1()
        form.Show()
        Assert.Equal("Notice!", notice())
        Assert.Equal("b.dll,c.dll", Items(form, "ListBox2"))
        form.Close()
    End Sub

    <Fact>
    Public Sub RegValueReadsAValueOrSaysWhatIsMissing()
        Dim form As New Form1()
        Dim errInfo As String = ""
        ' A found value comes back with errInfo empty. A missing value or key returns "" and names
        ' the missing part in errInfo.
        Assert.Equal(editor, form.RegValue(RegistryHive.LocalMachine, "SOFTWARE\Paint.NET", "TARGETDIR", errInfo))
        Assert.Equal("", errInfo)
        Assert.Equal("", form.RegValue(RegistryHive.LocalMachine, "SOFTWARE\Paint.NET", "NOSUCHVALUE", errInfo))
        Assert.Contains("NOSUCHVALUE", errInfo)
        Assert.Equal("", form.RegValue(RegistryHive.LocalMachine, "SOFTWARE\No Such Key", "TARGETDIR", errInfo))
        Assert.Contains("No Such Key", errInfo)
    End Sub

End Class
