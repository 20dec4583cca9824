Imports Microsoft.Win32

Public Class Form1

    ''' <summary>
    ''' These are Strings filled from Integer counts through implicit conversion.
    ''' </summary>
    Dim Count1 As String
    Dim Count2 As String
    Dim Count3 As String
    Dim Count4 As String
    Dim VersionNumber As String = "1.0.0.0"
    Dim installationdirectory As String


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text = "Paint.Net Plugin Manager X " & VersionNumber
        Dim regKey As RegistryKey
        Dim installDir As String
        regKey = Registry.LocalMachine.OpenSubKey("Software\Paint.Net")
        If regKey IsNot Nothing Then
            installDir = CStr(regKey.GetValue("TARGETDIR"))
            regKey.Close()
        End If
        ' VB treats Nothing as equal to "", so a missing key or a missing TARGETDIR value both
        ' fall through to the config file, then to the default path.
        If installDir <> "" Then
            installationdirectory = installDir
        Else
            MessageBox.Show("Could not find a Registry Key for Paint.Net, now Checking Config for a Location. See Help for alternative Methods of finding an Installation Directory.", "Notice!")
            ' CurDir is the process working directory, not the program's folder, so the config
            ' file and both stored-aside folders depend on where the tool was started from.
            If System.IO.File.Exists(CurDir() & "\Config\installationfolder.txt") Then
                Dim reader As System.IO.StreamReader = New System.IO.StreamReader(CurDir() & "\Config\installationfolder.txt")
                Dim configText As String = reader.ReadToEnd()
                reader.Close()
                If configText <> "" Then
                    ' The file's text is the path; the line break an editor leaves at its end is dropped.
                    installationdirectory = configText.TrimEnd(ControlChars.Cr, ControlChars.Lf)
                Else
                    MessageBox.Show("Could not find a Registry Key for Paint.Net, now using Default Installation Directory. See Help for alternative Methods of finding an Installation Directory.", "Notice!")
                    installationdirectory = "C:\Program Files\Paint.Net\"
                End If
            Else
                MessageBox.Show("Could not find a Registry Key for Paint.Net, now using Default Installation Directory. See Help for alternative Methods of finding an Installation Directory.", "Notice!")
                installationdirectory = "C:\Program Files\Paint.Net\"
            End If
        End If
        ' Runs only after installationdirectory is set on every branch above, since each list
        ' builder reads it.
        Listbuilder()

    End Sub

    ''' <summary>
    ''' Returns the named value of the key under the hive, or "" with ErrInfo saying whether the
    ''' key or the value was missing.
    ''' </summary>
    Public Function RegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByRef ErrInfo As String) As String
        Dim regKey As RegistryKey = RegistryKey.OpenBaseKey(Hive, RegistryView.Default).OpenSubKey(Key)
        If regKey Is Nothing Then
            ErrInfo = "The registry key " & Key & " does not exist."
            Return ""
        End If
        Dim value As Object = regKey.GetValue(ValueName)
        regKey.Close()
        If value Is Nothing Then
            ErrInfo = "The registry key " & Key & " has no value " & ValueName & "."
            Return ""
        End If
        Return CStr(value)
    End Function

    ''' <summary>
    ''' Each builder appends to its list without clearing it first, so this is run once at load.
    ''' Later changes move single items instead.
    ''' </summary>
    Private Sub Listbuilder()
        BuildLists1() 'list the filetypes
        BuildLists2() 'list the effectstypes
        BuildLists3() 'list the available effects
        BuildLists4() 'list the available filetypes
        RecountLists() 'recount the lists and adjust the count for all 4 lists

    End Sub
    ''' <summary>
    ''' Paths are joined by plain concatenation. The default path already ends in a backslash,
    ''' giving a doubled separator that Windows path handling accepts. A missing folder lists
    ''' nothing.
    ''' </summary>
    Private Sub BuildLists1()
        Dim FiletypeDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(installationdirectory & "\FileTypes\")
        Dim fileLoc As System.IO.FileInfo

        'add file names to listbox1
        If FiletypeDir.Exists Then
            For Each fileLoc In FiletypeDir.GetFiles("*.dll")
                ListBox1.Items.Add(fileLoc.Name)
            Next
        End If
        'change groupbox1 text to reflect number of items in list
        Count1 = ListBox1.Items.Count
        GroupBox1.Text = "File Types Installed = " & Count1

    End Sub
    Private Sub BuildLists2()
        Dim EffectDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(installationdirectory & "\Effects\")
        Dim fileLoc As System.IO.FileInfo

        'add files names to listbox2
        If EffectDir.Exists Then
            For Each fileLoc In EffectDir.GetFiles("*.dll")
                ListBox2.Items.Add(fileLoc.Name)
            Next
        End If
        'change groupbox2's text to reflect number of items in list
        Count2 = ListBox3.Items.Count
        GroupBox2.Text = "Effects Installed = " & Count2

    End Sub
    Private Sub BuildLists4()
        Dim FiletypeDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(CurDir() & "\FileTypes\")
        Dim fileLoc As System.IO.FileInfo
        'add file names to listbox4
        If FiletypeDir.Exists Then
            For Each fileLoc In FiletypeDir.GetFiles("*.dll")
                ListBox4.Items.Add(fileLoc.Name)
            Next
        End If
        'change groupbox4 text to reflect number of items in list
        Count4 = ListBox4.Items.Count
        GroupBox4.Text = "File Types Available = " & Count4

    End Sub
    Private Sub BuildLists3()
        Dim EffectDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(CurDir() & "\Effects\")
        Dim fileLoc As System.IO.FileInfo
        'add files names to listbox3
        If EffectDir.Exists Then
            For Each fileLoc In EffectDir.GetFiles("*.dll")
                ListBox3.Items.Add(fileLoc.Name)
            Next
        End If
        'change groupbox3's text to reflect number of items in list
        Count3 = ListBox2.Items.Count
        GroupBox3.Text = "Effects Available = " & Count3

    End Sub
    ''' <summary>
    ''' Titles each box with what its list holds and how many.
    ''' </summary>
    Private Sub RecountLists()
        ListBox1.Refresh()
        ListBox2.Refresh()
        ListBox3.Refresh()
        ListBox4.Refresh()
        GroupBox1.Text = "File Types Installed = " & ListBox1.Items.Count
        ' In the designer, GroupBox2 contains ListBox3 and GroupBox3 contains ListBox2, so these
        ' crossed pairs give each box the count of the list it holds.
        GroupBox2.Text = "Effects Available = " & ListBox3.Items.Count
        GroupBox3.Text = "Effects Installed = " & ListBox2.Items.Count
        GroupBox4.Text = "File Types Available = " & ListBox4.Items.Count
    End Sub

    ''' <summary>
    ''' Moves a plug-in file and tells whether it now stands at the target and no longer at the
    ''' source. A plug-in that is in use, already at the target or behind missing rights stays
    ''' where it was, and the caller tells the user.
    ''' </summary>
    Private Function MovePlugin(ByVal source As String, ByVal target As String) As Boolean
        Try
            System.IO.File.Move(source, target)
        Catch ex As System.IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
        Return System.IO.File.Exists(target) AndAlso Not System.IO.File.Exists(source)
    End Function

    ''' <summary>
    ''' Moves the selected file type from the editor's folder to the stored-aside folder. The list
    ''' item moves only after the file is confirmed at its new place, so the lists keep matching the
    ''' folders.
    ''' </summary>
    Private Sub fileun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fileun.Click
        If ListBox1.SelectedItem Is Nothing Then Exit Sub
        Dim filetype As String = ListBox1.SelectedItem.ToString
        '>>Uninstall filetype<<
        If MovePlugin(installationdirectory & "\FileTypes\" & filetype, CurDir() & "\FileTypes\" & filetype) Then
            '> move listbox item from listbox1 to listbox4 if above is a success <
            ListBox4.Items.Add(filetype)
            ' Remove matches by value, so with duplicate names only the first match is removed.
            ListBox1.Items.Remove(filetype)
        Else
            '> Do nothing if file still exists in original directory <
            MessageBox.Show("Plugin Manager Failed to either Locate and/or move the selected Plugin, please try Again", "Error")
        End If
        'adjust list item count of listboxes
        RecountLists()

    End Sub

    ''' <summary>
    ''' Same flow as fileun_Click, for effects: ListBox2 to ListBox3.
    ''' </summary>
    Private Sub effectun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles effectun.Click
        If ListBox2.SelectedItem Is Nothing Then Exit Sub
        Dim effect As String = ListBox2.SelectedItem.ToString
        '>> uninstall Effect<<
        If MovePlugin(installationdirectory & "\Effects\" & effect, CurDir() & "\Effects\" & effect) Then
            '> move listbox item from listbox2 to listbox3 if above is a success <
            ListBox3.Items.Add(effect)
            ListBox2.Items.Remove(effect)
        Else
            '> Do nothing if file still exists in original directory <
            MessageBox.Show("Plugin Manager Failed to either Locate and/or move the selected Plugin, please try Again", "Error")
        End If
        'adjust list item count of listboxes
        RecountLists()


    End Sub

    ''' <summary>
    ''' Reverse of fileun_Click: ListBox4 back to the editor's FileTypes folder.
    ''' </summary>
    Private Sub filein_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles filein.Click
        If ListBox4.SelectedItem Is Nothing Then Exit Sub
        Dim filetype As String = ListBox4.SelectedItem.ToString
        '>> Install filetype <<
        If MovePlugin(CurDir() & "\FileTypes\" & filetype, installationdirectory & "\FileTypes\" & filetype) Then
            '> move listbox item from listbox4 to listbox1 if above is a success <
            ListBox4.Items.Remove(filetype)
            ListBox1.Items.Add(filetype)
        Else
            '> Do nothing if file still exists in original directory <
            MessageBox.Show("Plugin Manager Failed to either Locate and/or move the selected Plugin, please try Again", "Error")
        End If
        'adjust list item count of listboxes
        RecountLists()


    End Sub

    ''' <summary>
    ''' Reverse of effectun_Click: ListBox3 back to the editor's Effects folder.
    ''' </summary>
    Private Sub effectin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles effectin.Click
        If ListBox3.SelectedItem Is Nothing Then Exit Sub
        Dim effect As String = ListBox3.SelectedItem.ToString
        '>> Install Effect <<
        If MovePlugin(CurDir() & "\Effects\" & effect, installationdirectory & "\Effects\" & effect) Then
            '>move listbox item from listbox3 to listbox2 if above is a success<
            ListBox3.Items.Remove(effect)
            ListBox2.Items.Add(effect)
        Else
            MessageBox.Show("Plugin Manager Failed to either Locate and/or move the selected Plugin, please try Again", "Error")
        End If
        'adjust list item count of listboxes
        RecountLists()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'recount lists
        RecountLists()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        My.Forms.AboutBox1.Show()
    End Sub

    ''' <summary>
    ''' Clearing the other three lists leaves at most one selection across the form, so each arrow
    ''' button acts only on a choice made in its own list. A list that has just been cleared clears
    ''' nothing, so the choice that cleared it stays.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If ListBox1.SelectedIndex = -1 Then Exit Sub
        ListBox2.ClearSelected()
        ListBox3.ClearSelected()
        ListBox4.ClearSelected()

    End Sub

    Private Sub ListBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox2.SelectedIndexChanged
        If ListBox2.SelectedIndex = -1 Then Exit Sub
        ListBox1.ClearSelected()
        ListBox3.ClearSelected()
        ListBox4.ClearSelected()
    End Sub

    Private Sub ListBox4_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox4.SelectedIndexChanged
        If ListBox4.SelectedIndex = -1 Then Exit Sub
        ListBox2.ClearSelected()
        ListBox3.ClearSelected()
        ListBox1.ClearSelected()
    End Sub

    Private Sub ListBox3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox3.SelectedIndexChanged
        If ListBox3.SelectedIndex = -1 Then Exit Sub
        ListBox2.ClearSelected()
        ListBox1.ClearSelected()
        ListBox4.ClearSelected()

    End Sub


End Class
