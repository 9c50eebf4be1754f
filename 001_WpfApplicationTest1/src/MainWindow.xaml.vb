' A WPF window that loads skill definitions and player names from two text files, then emulates a
' game server with a DispatcherTimer. LoadSkills fills the SkillSystem Skills collection and both
' skill list views in the same order, so one index names the same skill everywhere. LoadNames
' appends to PlayerNames. Each tick turns names that have no player yet into Players, then tests
' one random skill per player and logs any base change. On Loaded, the timer interval is set, both
' files are loaded and the players are bound before the timer starts.
Imports System.Windows
Imports SkillSystem

Public Class MainWindow
    ''' <summary>
    ''' Filled only by LoadNames and never shrunk here, which the tick's index matching relies on.
    ''' </summary>
    Private PlayerNames As New ObservableCollection(Of PlayerName)
    Private Players As New ObservableCollection(Of Player)
    ''' <summary>
    ''' Declared WithEvents so ServerTimer__Tick can handle Tick. Its Interval comes from the two
    ''' sliders.
    ''' </summary>
    Private WithEvents ServerTimer As New DispatcherTimer
    ''' <summary>
    ''' One Random instance is reused across all ticks and players.
    ''' </summary>
    Private Randomizer As New Random

    Private Sub MenuItem_Exit__Click(sender As Object, e As RoutedEventArgs) Handles MenuItem_Exit.Click
        Close()
    End Sub

#Region "Loading files"
    ''' <summary>
    ''' Adds a colon to ID when Line has one anywhere, then strips that prefix. For example,
    ''' "version: 1" with ID "version" becomes ID "version:" and returns "1".
    ''' </summary>
    Public Function ExtractData(ByVal Line As String, ByVal ID As String) As String
        If Not Line.IndexOf(":") < 0 AndAlso Not ID.Last = ":" Then Return ExtractData(Line, ID & ":")
        ' The line must be longer than the prefix, so a bare "version:" with no value throws here.
        If Not Line.Length > ID.Length OrElse Line.Substring(0, ID.Length) <> ID Then Throw New Exception("Expected ID (" & ID & ") not found!")
        ' Callers that assign the result to an Integer convert it implicitly, so a non-numeric
        ' value throws at that assignment.
        Return Line.Substring(ID.Length).Trim
    End Function

    Private Sub MenuItem_LoadSkills__Click(sender As Object, e As RoutedEventArgs) Handles MenuItem_LoadSkills.Click
        LoadSkills()
    End Sub

    Private Sub MenuItem_LoadNames__Click(sender As Object, e As RoutedEventArgs) Handles MenuItem_LoadNames.Click
        LoadNames()
    End Sub

    Private Sub Button_File__Click(sender As Object, e As RoutedEventArgs) Handles Button_SkillsFile.Click, Button_NamesFile.Click
        ' Only picks the path of the box beside the button; loading stays with the menu.
        Dim FileBox As TextBox = IIf(sender Is Button_SkillsFile, TextBox_SkillsFile, TextBox_NamesFile)
        Dim Dialog As New Microsoft.Win32.OpenFileDialog With {.FileName = FileBox.Text}
        ' ShowDialog returns a nullable Boolean, so only a confirmed choice replaces the text and
        ' Cancel keeps the old path.
        If Dialog.ShowDialog() Then FileBox.Text = Dialog.FileName
    End Sub

    Private Sub Slider_Server__ValueChanged(sender As Object, e As RoutedEventArgs) Handles Slider_EmulationSpeed.ValueChanged, Slider_TickDuration.ValueChanged
        ' The label can still be Nothing while the window is being built. For example, a 250 ms
        ' tick at speed 2 gives a 125 ms interval.
        If Not Label_ServerSpeedDetail Is Nothing Then
            Label_ServerSpeedDetail.Content = GetServerSpeedDetailString()
            ' One tick of that duration, at that many emulated seconds to a real one.
            ServerTimer.Interval = TimeSpan.FromMilliseconds(Slider_TickDuration.Value / Slider_EmulationSpeed.Value)
        End If
    End Sub

    Private Sub MainWindow__Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Called with Nothing to set the label and interval before the timer runs.
        Slider_Server__ValueChanged(Nothing, Nothing)
        LoadSkills()
        LoadNames()
        ListView_Players.ItemsSource = Players
        ' Started last, so the first tick already sees loaded skills and names. An exception from
        ' either load stops the handler before this line.
        ServerTimer.Start()
    End Sub
#End Region

#Region "Main window stuff"
    Public Function GetServerSpeedDetailString() As String
        ' Only a tick of exactly 250 counts as normal, and "s" is dropped only at speed 1. For
        ' example, 500 and 2 give "laggy, 1 tick equals 500ms, and 1 real second equals 2 emulated
        ' seconds".
        Return "The server runs " & IIf(Slider_TickDuration.Value = 250, "at normal speed", "laggy") & ", 1 tick equals " & _
             CInt(Slider_TickDuration.Value) & "ms, and 1 real second equals " & Slider_EmulationSpeed.Value & " emulated second" & IIf(Slider_EmulationSpeed.Value <> 1, "s", "")
    End Function

    Private Sub ServerTimer__Tick(sender As Object, e As EventArgs) Handles ServerTimer.Tick
        ServerLoop_TickCount += 1
        ' PlayerNames only grows, so player i bears name i.
        For i As Integer = Players.Count To PlayerNames.Count - 1
            ' Only names loaded since the last tick get a player, so a second LoadNames adds
            ' players on the next tick.
            Players.Add(New Player With {.Name = PlayerNames(i).Name})
        Next
        For Each PlayerItem As Player In Players
            ' Next(Count) gives an index from 0 to Count - 1, matching the order LoadSkills added
            ' skills.
            Dim SkillNumber As Integer = Randomizer.Next(Skills.Count)
            If Skills.IsSkillEnabled(SkillNumber) AndAlso Skills.GetSkillObject(SkillNumber).CanUse Then
                ' Bases are read before and after TestSkill so that only ticks that changed a base
                ' are logged.
                Dim OldBase As Integer = PlayerItem.GetBaseSkill(SkillNumber)
                PlayerItem.TestSkill(SkillNumber, 0, 0)
                Dim NewBase As Integer = PlayerItem.GetBaseSkill(SkillNumber)
                ' Inserting at index 0 keeps the newest change at the top of the list.
                If NewBase <> OldBase Then ListBox_Activity.Items.Insert(0, "Tick " & ServerLoop_TickCount & ": " & _
                    PlayerItem.Name & " " & Skills.GetSkillObject(SkillNumber).Name & " " & OldBase & " -> " & NewBase)
            End If
        Next
    End Sub

    Private Sub TextBox_Test__TextChanged(sender As Object, e As RoutedEventArgs) Handles TextBox_TestStr.TextChanged, TextBox_TestDex.TextChanged, TextBox_TestInt.TextChanged, TextBox_TestBaseSkill.TextChanged
        ' Non-numeric stats and bases give 0, as in LoadSkills.
        Dim TestMobile As New Mobile
        Dim Base As Integer
        Short.TryParse(TextBox_TestStr.Text, TestMobile.Str)
        Short.TryParse(TextBox_TestDex.Text, TestMobile.Dex)
        Short.TryParse(TextBox_TestInt.Text, TestMobile.Int)
        Integer.TryParse(TextBox_TestBaseSkill.Text, Base)
        Dim DisplayedTotal As Integer = 0
        ' Uses the row position n as the skill number, which holds because LoadSkills adds to this
        ' list and to Skills in the same order.
        For n As Integer = 0 To ListView_TestSkills.Items.Count - 1
            Dim Skill As SkillTest = ListView_TestSkills.Items(n)
            ' Every test skill gets the same typed base, both on the listed item and on the
            ' mobile.
            Skill.Base = Base
            TestMobile.SetSkillLevel(n, Base)
            DisplayedTotal += TestMobile.GetSkillLevelReal(n, 0)
        Next
        ' CInt widens before adding, so three Short stats such as 20000 each sum to 60000 instead
        ' of overflowing Short.
        Label_StatTotal.Content = "Stat total: " & (CInt(TestMobile.Str) + TestMobile.Dex + TestMobile.Int)
        ' CLng keeps Base times the skill count from overflowing Integer.
        Label_BaseTotal.Content = "Base total: " & CLng(Base) * ListView_TestSkills.Items.Count
        Label_DisplayedTotal.Content = "Displayed total: " & DisplayedTotal
        ' Refresh redraws the rows so the new Base values show.
        ListView_TestSkills.Items.Refresh()
    End Sub
#End Region

#Region "File loading"
    Public Sub LoadSkills()
        ' Declared outside the loop. It is read and used only for version 1 files.
        Dim Line16 As String = Nothing
        Using FileReader As New IO.StreamReader(TextBox_SkillsFile.Text, False)

            ' The labels are blanked first and filled only after every record parses, so a failed
            ' load leaves them empty even though earlier records were already added.
            Label_FileVersion.Content = Nothing
            Label_StatCurve.Content = Nothing
            Label_SkillCurve.Content = Nothing
            Label_SkillCount.Content = Nothing

            ListView_Skills.SelectedItems.Clear()
            ListView_Skills.Items.Clear()
            ListView_TestSkills.SelectedItems.Clear()
            ListView_TestSkills.Items.Clear()
            ' Skills is cleared together with both lists so their indexes stay aligned.
            Skills.Clear()

            Dim Line0 As String = FileReader.ReadLine
            Dim Line1 As String = FileReader.ReadLine
            Dim Line2 As String = FileReader.ReadLine
            ' The header lines must come in the order version, StatCurve, SkillCurve, and only
            ' versions 0 and 1 pass.
            Dim FileVersion As Integer = ExtractData(Line0, "version")
            If FileVersion < 0 OrElse FileVersion > 1 Then Throw New Exception("Version " & FileVersion & " not supported!")
            Dim StatCurve As Integer = ExtractData(Line1, "StatCurve")
            Dim SkillCurve As Integer = ExtractData(Line2, "SkillCurve")
            InitStatCurve(StatCurve)
            InitSkillCurve(SkillCurve)

            Do Until FileReader.EndOfStream
                Dim IDLine As String = FileReader.ReadLine
                ' Each record must begin with one of the two accepted separator rows of '#'
                ' characters.
                If IDLine <> "################################" AndAlso _
               IDLine <> "#################################" Then Throw New Exception("Invalid comment line: '" & IDLine & "'!")
                ' The read order defines the record layout.
                ' The layout is Skill, Strength, Dexterity, Intelligence, StrReq, DexReq, IntReq,
                ' AdvRate, StatAdvRate, SkillStat, CanUse, SkillWeight, SkillScript, then Version only
                ' in version 1 files.
                Dim Line3 As String = FileReader.ReadLine
                Dim Line4 As String = FileReader.ReadLine
                Dim Line5 As String = FileReader.ReadLine
                Dim Line6 As String = FileReader.ReadLine
                Dim Line7 As String = FileReader.ReadLine
                Dim Line8 As String = FileReader.ReadLine
                Dim Line9 As String = FileReader.ReadLine
                Dim Line10 As String = FileReader.ReadLine
                Dim Line11 As String = FileReader.ReadLine
                Dim Line12 As String = FileReader.ReadLine
                Dim Line13 As String = FileReader.ReadLine
                Dim Line14 As String = FileReader.ReadLine
                Dim Line15 As String = FileReader.ReadLine
                ' Version 1 records have one more line than version 0 records, so the next
                ' separator is read from the right place.
                If FileVersion >= 1 Then Line16 = FileReader.ReadLine

                Dim SkillName As String = ExtractData(Line3, "Skill")
                Dim Strength As Integer = ExtractData(Line4, "Strength")
                Dim Dexterity As Integer = ExtractData(Line5, "Dexterity")
                Dim Intelligence As Integer = ExtractData(Line6, "Intelligence")
                Dim StrReq As Integer = ExtractData(Line7, "StrReq")
                Dim DexReq As Integer = ExtractData(Line8, "DexReq")
                Dim IntReq As Integer = ExtractData(Line9, "IntReq")
                Dim AdvRateStr As String = ExtractData(Line10, "AdvRate")
                Dim StatAdvRate As Integer = ExtractData(Line11, "StatAdvRate")
                Dim AdvRate() As String = AdvRateStr.Split(" "c)
                ' The value must split on single spaces into exactly three numbers. For example,
                ' "10 20 30" gives A=10, B=20, C=30, while a double space adds an empty part and
                ' throws.
                If AdvRate.Count <> 3 Then Throw New Exception("AdvRate (" & AdvRateStr & ") is invalid!")
                Dim SkillStat As Integer = ExtractData(Line12, "SkillStat")
                Dim CanUse As String = ExtractData(Line13, "CanUse")
                Dim SkillWeight As Integer = ExtractData(Line14, "SkillWeight")
                Dim Script As String = ExtractData(Line15, "SkillScript")
                Dim Version As Integer = 0
                If FileVersion >= 1 Then Version = ExtractData(Line16, "Version")

                ' CanUse is false only when the value starts with f or F, so "false" or "F"
                ' disables the skill and anything else, even "0", enables it.
                Dim Skill As New SkillTest With {.Name = SkillName, .Strength = Strength, .Dexterity = Dexterity, .Intelligence = Intelligence, _
                    .StrReq = StrReq, .DexReq = DexReq, .IntReq = IntReq, .AdvRateA = CInt(AdvRate(0)), _
                    .AdvRateB = CInt(AdvRate(1)), .AdvRateC = CInt(AdvRate(2)), .SkillStat = SkillStat, .CanUse = Not (CanUse(0) = "f"c OrElse CanUse(0) = "F"), _
                    .SkillWeight = SkillWeight, .Script = Script, .Version = Version}
                ' New skills take the current test base so the test list matches the test box.
                Integer.TryParse(TextBox_TestBaseSkill.Text, Skill.Base)
                Skills.AddSkill(Skill)
                ListView_Skills.Items.Add(Skill)
                ListView_TestSkills.Items.Add(Skill)
            Loop

            Label_FileVersion.Content = FileVersion
            Label_StatCurve.Content = StatCurve
            Label_SkillCurve.Content = SkillCurve
            Label_SkillCount.Content = Skills.Count
        End Using
    End Sub

    ''' <summary>
    ''' PlayerNames is not cleared, so loading again appends every name again.
    ''' </summary>
    Public Sub LoadNames()
        Dim FileReader As New IO.StreamReader(TextBox_NamesFile.Text, False)
        Do Until FileReader.EndOfStream
            Dim Line As String = FileReader.ReadLine
            Line = Line.Replace("<", "").Replace(">", "").Trim
            ' A MALE line needs at least two characters after the prefix. Names containing "the "
            ' or "lord " in any case are skipped, so "MALE Lord Brand" is dropped.
            If Line.Length > 6 AndAlso Line.Substring(0, 5) = "MALE " Then
                Dim NameItem As New PlayerName With {.Sex = "Male", .Name = Line.Substring(5).TrimStart}
                If NameItem.Name.ToLowerInvariant.IndexOf("the ") < 0 AndAlso NameItem.Name.ToLowerInvariant.IndexOf("lord ") < 0 Then PlayerNames.Add(NameItem)
            End If
            If Line.Length > 8 AndAlso Line.Substring(0, 7) = "FEMALE " Then
                ' Substring(6) keeps the space after FEMALE, and TrimStart removes it. Only "the "
                ' filters female names.
                Dim NameItem As New PlayerName With {.Sex = "Female", .Name = Line.Substring(6).TrimStart}
                If NameItem.Name.ToLowerInvariant.IndexOf("the ") < 0 Then PlayerNames.Add(NameItem)
            End If
        Loop
        FileReader.Close()

        ' Assigning the same ObservableCollection again is harmless, since the list view follows
        ' later additions anyway.
        ListView_Names.ItemsSource = PlayerNames
    End Sub
#End Region
End Class
