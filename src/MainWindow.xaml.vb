' Edits timed captions, a title and up to three credits for one video, and keeps them as a list of
' XML templates that lines up by index with the Template combo box. Every edit calls ResetChanges,
' which clears RenderedVideo and stores a fresh Export of the form over the selected template.
' Choosing a template runs Import, which copies that document back into the form. RenderVideo
' starts one background render per change and can load the result into the replayer. A 50 ms timer
' drives the clocks, both sliders and the caption display. Captions is shared with the render
' thread under SyncLock, and Export reads controls through Dispatcher.Invoke so it can run off the
' UI thread.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class MainWindow
    ''' <summary>
    ''' Kept sorted and free of overlaps by UnifyCaptions, and read by both the UI thread and the
    ''' render thread, so every access takes SyncLock on this list.
    ''' </summary>
    Dim Captions As New List(Of Caption)
    Dim Playing As Long = 0
    ''' <summary>
    ''' Enabled when the field is set up, so it ticks for the window's whole life, about 20 times a
    ''' second.
    ''' </summary>
    Dim Timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(50), .IsEnabled = True}
    Dim StartCaption As Double
    Dim StartTime As Date
    Dim REset As Long = 0
    Dim R1 As Windows.Media.Imaging.BitmapImage
    Dim R2 As Windows.Media.Imaging.BitmapImage


    ''' <summary>
    ''' Set to 1 while the timer moves Seeker, so Seek can tell a timer update from a user drag and
    ''' does not seek the player to where it already is.
    ''' </summary>
    Dim DoNotUpdate As Long = 0
    Dim DoNotUpdate2 As Long = 0
    ''' <summary>
    ''' 0 means the form changed since the last render started, 1 means a render was already started
    ''' for the current state. Only ResetChanges sets it back to 0.
    ''' </summary>
    Dim RenderedVideo As Long = 0
    Dim Lock As New Semaphore(0, 1)
    ''' <summary>
    ''' Index i holds the document for Template.Items(i). Every add or remove must change both lists
    ''' in the same order, or ResetChanges and Import will use the wrong template.
    ''' </summary>
    Dim Templates As New List(Of XDocument)

    Public Sub New()
        AddHandler Timer.Tick, Sub()
                                   Dim Position As TimeSpan = player.Position
                                   Dim CurrentTicks As Long = Position.Ticks
                                   ' The flag brackets only the slider assignment, because
                                   ' ValueChanged fires synchronously inside that assignment.
                                   Interlocked.Exchange(DoNotUpdate, 1)
                                   Seeker.Value = CurrentTicks
                                   Interlocked.Exchange(DoNotUpdate, 0)
                                   Clock.Content = TimeSpan.FromTicks(CurrentTicks).ToString
                                   Clock2.Content = replayer.Position
                                   Interlocked.Exchange(DoNotUpdate2, 1)
                                   Seeker2.Value = replayer.Position.Ticks
                                   Interlocked.Exchange(DoNotUpdate2, 0)
                                   Dim Text As String = Nothing
                                   SyncLock Captions
                                       ' Intervals are half-open, so at exactly one caption's end
                                       ' the next caption, which UnifyCaptions trims to start
                                       ' there, is shown instead. When no caption covers the
                                       ' position, the display is blanked.
                                       If Captions.Exists(Function(x) Position.TotalSeconds >= x.StartTime AndAlso Position.TotalSeconds < x.EndTime) Then
                                           Text = Captions.First(Function(x) Position.TotalSeconds >= x.StartTime AndAlso Position.TotalSeconds < x.EndTime).Content
                                       Else
                                           Text = ""
                                       End If
                                   End SyncLock
                                   captionDisplay.Text = Text
                               End Sub
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' CaptionsList holds the Caption objects themselves, so the selected item is the same instance
    ''' that Captions holds, and both callbacks can edit or remove it by reference.
    ''' </summary>
    Private Sub EditCaption() Handles CaptionsList.MouseDoubleClick
        Dim index = CaptionsList.SelectedIndex
        If index > -1 Then
            Dim Selected As Caption = CaptionsList.Items(index)

            ' Save writes back through the caption captured at double-click and then re-sorts.
            ' Delete removes both the ListBox item and the caption by reference.
            Dim Window As New EditWindow(Selected.Content, Selected.StartTime, Sub(Ca, T)
                                                                                   SyncLock Captions
                                                                                       Selected.Content = Ca
                                                                                       Selected.StartTime = T
                                                                                       ' The edit window passes no end time. UnifyCaptions
                                                                                       ' re-sorts and computes the end again from the new
                                                                                       ' text.
                                                                                       UnifyCaptions()
                                                                                   End SyncLock
                                                                               End Sub, Sub()
                                                                                            ' Removing a caption leaves the rest sorted, so no
                                                                                            ' UnifyCaptions is needed. ResetChanges still
                                                                                            ' records the change.
                                                                                            CaptionsList.Items.Remove(Selected)
                                                                                            SyncLock Captions
                                                                                                Captions.Remove(Selected)
                                                                                            End SyncLock
                                                                                            ResetChanges()
                                                                                        End Sub)
            Window.Show()
        End If
    End Sub

    ''' <summary>
    ''' The end time set here only lasts until UnifyCaptions, which recomputes every end from word
    ''' counts.
    ''' </summary>
    Private Sub AddCaption(cap As String, starttime As Double, duration As Double)
        Dim NewCaption As New Caption With {.Content = cap, .StartTime = starttime, .EndTime = starttime + duration}
        SyncLock Captions
            Captions.Add(NewCaption)
            UnifyCaptions()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Callers must hold the Captions lock. It sorts with Caption's own ordering, gives each
    ''' caption 0.5 s per word with a 1 s minimum, then trims overlaps.
    ''' </summary>
    Private Sub UnifyCaptions()
        Captions.Sort()
        For p = 0 To Captions.Count - 1
            ' A regex word is any run of word characters. "Hello there, world" gives 3 × 0.5 = 1.5
            ' s, and a single word gives 0.5, which becomes 1 s.
            Captions(p).EndTime = Captions(p).StartTime + Math.Max(Regex.Matches(Captions(p).Content, "\w+").Count * 0.5, 1)
        Next
        ' A caption at 10 s with 6 words would end at 13 s. If the next one starts at 12 s, the
        ' end becomes 12 s, so at most one caption covers any moment.
        For p = 0 To Captions.Count - 2
            If Captions(p).EndTime > Captions(p + 1).StartTime Then
                Captions(p).EndTime = Captions(p + 1).StartTime
            End If
        Next
        ' BeginInvoke queues the ListBox rebuild, so it runs after the caller has released the
        ' Captions lock.
        CaptionsList.Dispatcher.BeginInvoke(Sub()
                                                CaptionsList.Items.Clear()
                                                For Each c In Captions
                                                    CaptionsList.Items.Add(c)
                                                Next
                                            End Sub)
        ResetChanges()
    End Sub

    ''' <summary>
    ''' Seeker's value is in ticks, the same unit the timer writes and Player_MediaOpened uses for
    ''' Maximum.
    ''' </summary>
    Protected Sub Seek(Sender As Object, E As RoutedEventArgs) Handles Seeker.ValueChanged
        If Interlocked.Read(DoNotUpdate) = 0 Then
            player.Position = New TimeSpan(Seeker.Value)
        End If
    End Sub

    Protected Sub Seek2(Sender As Object, E As RoutedEventArgs) Handles Seeker2.ValueChanged
        If Interlocked.Read(DoNotUpdate2) = 0 Then
            replayer.Position = New TimeSpan(Seeker2.Value)
        End If
    End Sub

    Private Sub LoadButton_Click(sender As Object, e As RoutedEventArgs) Handles LoadButton.Click
        Dim openFileDialog As New Microsoft.Win32.OpenFileDialog() With {
            .Filter = "Video Files (*.wmv,*.mpeg,*.mpg,*.avi,*.mkv,*.mov,*.mp4,*.mpeg4,*.webm)|*.wmv;*.mpeg;*.mpg;*.avi;*.mkv;*.mov;*.mp4;*.mpeg4;*.webm",
            .Multiselect = False,
            .CheckFileExists = True
        }
        ' ShowDialog returns a nullable Boolean. A cancelled or closed dialog counts as False, so
        ' nothing is loaded.
        If openFileDialog.ShowDialog(Me) Then
            LoadVideo(openFileDialog.FileName)
        End If
    End Sub

    Private Sub LoadVideo(source As String)
        ' A null or empty source leaves the current video and FilenameBox untouched. Import relies
        ' on this for templates whose source is "".
        If source IsNot Nothing AndAlso source <> "" Then
            ' New Uri needs an absolute path, which the open dialog always supplies.
            player.Source = New Uri(source)
            ResetChanges()
            FilenameBox.Dispatcher.Invoke(Sub()
                                              ' Changing the text also raises ChangeSource, which
                                              ' calls ResetChanges a second time.
                                              FilenameBox.Text = source
                                          End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Runs after every edit, so the selected template always mirrors the form. It expects Template
    ''' to have a selection, because SelectedIndex is used as the list index directly.
    ''' </summary>
    Private Sub ResetChanges()
        Interlocked.Exchange(RenderedVideo, 0)
        Template.Dispatcher.Invoke(Sub()
                                       ' Replaces the list entry with a new document and does not
                                       ' edit the old one. Code that already holds the old
                                       ' document keeps reading unchanged data.
                                       Templates(Template.SelectedIndex) = Export()
                                   End Sub)
    End Sub

    Protected Sub Player_Loaded(sender As Object, e As RoutedEventArgs) Handles player.Loaded
        player.Position = TimeSpan.Zero
        player.Pause()
    End Sub

    Protected Sub Player_MediaOpened(sender As Object, e As RoutedEventArgs) Handles player.MediaOpened
        ' Maximum is in ticks, so for a 2-minute video it becomes 1,200,000,000.
        Seeker.Maximum = player.NaturalDuration.TimeSpan.Ticks
    End Sub

    Protected Sub Replayer_MediaOpened(sender As Object, e As RoutedEventArgs) Handles replayer.MediaOpened
        Seeker2.Maximum = replayer.NaturalDuration.TimeSpan.Ticks
    End Sub


    Private Sub CaptionButton_Click(sender As Object, e As RoutedEventArgs) Handles CaptionButton.Click
        player.Pause()
        ' Pausing first fixes the start time at the moment the button was pressed, while the user
        ' types.
        Dim StartTime As Double = player.Position.TotalSeconds
        Dim Caption = InputBox("Caption", "Enter caption", "")
        ' InputBox returns "" on cancel, so nothing is added. ResetChanges and Play still run.
        If Caption <> "" Then
            AddCaption(Caption, StartTime, Math.Max(Regex.Matches(Caption, "\w+").Count * 0.5, 1))
        End If
        ResetChanges()
        player.Play()
    End Sub

    Private Sub PlayButton_Click(sender As Object, e As RoutedEventArgs) Handles PlayButton.Click
        player.Play()
    End Sub

    Private Sub PauseButton_Click(sender As Object, e As RoutedEventArgs) Handles PauseButton.Click
        player.Pause()
    End Sub

    Private Sub Renderer(ReadyPreview As Boolean, UseHardware As Boolean)
        RenderVideo(ReadyPreview, UseHardware)
    End Sub

    ''' <summary>
    ''' Both the render button and the preview button end up here. ReadyPreview decides whether the
    ''' finished file is loaded into the replayer.
    ''' </summary>
    Private Sub RenderVideo(ReadyPreview As Boolean, UseHardware As Boolean)
        ' Exchange returns the old value, so only the first call after a change starts a render.
        ' Later calls do nothing until ResetChanges clears the flag.
        If Interlocked.Exchange(RenderedVideo, 1) = 0 Then
            Dim OutputFile As String = Nothing
            Output.Dispatcher.Invoke(Sub()
                                         OutputFile = Output.Text
                                     End Sub)
            ' The Output box wins. Only an empty box opens the save dialog.
            If OutputFile Is Nothing OrElse OutputFile = "" Then
                Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog() With {
                    .Filter = "MP4 Files (*.mp4)|*.mp4",
                    .OverwritePrompt = True,
                    .ValidateNames = True,
                    .CheckPathExists = True,
                    .AddExtension = True
                }
                ' The dialog reopens until a file is chosen, so cancelling cannot leave OutputFile
                ' empty.
                While Not saveFileDialog.ShowDialog(Me)
                End While
                OutputFile = saveFileDialog.FileName
            End If
            ' The stored template gets the chosen path too, so a later Save or batch run uses it.
            Template.Dispatcher.Invoke(Sub()
                                           Templates(Template.SelectedIndex).Element("parody").Attribute("output").Value = OutputFile
                                       End Sub)
            ' Export runs again on this thread, so it captures the form as it is when the thread
            ' starts. A background thread does not keep the process alive after the window closes.
            Dim RenderThread As New Thread(Sub()
                                           Dim Content As XDocument = Export()
                                           Content.Element("parody").Attribute("output").Value = OutputFile
                                           Module1.Render(RenderedVideo, Content, Me, UseHardware)
                                           ' PreviewLoad marshals to the UI thread, because this
                                           ' code runs on the render thread.
                                           If ReadyPreview Then PreviewLoad(OutputFile)
                                       End Sub) With {.IsBackground = True}
            RenderThread.SetApartmentState(ApartmentState.STA)

            RenderThread.Start()
        End If
    End Sub

    Private Sub PreviewLoad(source As String)
        replayer.Dispatcher.Invoke(Sub()
                                       replayer.Source = New Uri(source)
                                   End Sub)
    End Sub

    Private Sub PlayButton2_Click(sender As Object, e As RoutedEventArgs) Handles PlayButton2.Click
        ' Renders only if something changed since the last render. Play starts at once on whatever
        ' source the replayer already has, and a new render replaces it later through PreviewLoad.
        Renderer(True, False)
        replayer.Play()
    End Sub

    Private Sub PauseButton2_Click(sender As Object, e As RoutedEventArgs) Handles PauseButton2.Click
        replayer.Pause()
    End Sub

    ''' <summary>
    ''' Builds a parody element with source, output and name attributes, a meta title, one caption
    ''' per entry and up to three credit elements. Each control is read through its dispatcher, so
    ''' the render thread can call this.
    ''' </summary>
    Private Function Export() As XDocument
        Dim Parody As XDocument = New XDocument(New XDeclaration("1.0", "utf-8", "yes"))

        Dim Script = New XElement("parody")

        FilenameBox.Dispatcher.Invoke(Sub()
                                          Script.Add(New XAttribute("source", FilenameBox.Text))
                                      End Sub)
        Output.Dispatcher.Invoke(Sub()
                                     Script.Add(New XAttribute("output", Output.Text))
                                 End Sub)
        Template.Dispatcher.Invoke(Sub()
                                       Script.Add(New XAttribute("name", Template.Items(Template.SelectedIndex)))
                                   End Sub)

        Parody.Add(Script)

        MovieTitle.Dispatcher.Invoke(Sub()
                                         Script.Add(New XElement("meta", New XElement("title", MovieTitle.Text)))
                                     End Sub)

        SyncLock Captions
            For Each C In Captions
                ' A Double in an XAttribute is written in XML invariant format, which matches the
                ' InvariantCulture parse in Import.
                Script.Add(New XElement("caption", New XAttribute("start", C.StartTime), New XAttribute("end", C.EndTime), C.Content))
            Next
        End SyncLock


        Dim CreditTitles(2) As String
        Dim Credits(2) As String

        CreditTitle1.Dispatcher.Invoke(Sub()
                                           CreditTitles(0) = CreditTitle1.Text
                                       End Sub)
        CreditTitle2.Dispatcher.Invoke(Sub()
                                           CreditTitles(1) = CreditTitle2.Text
                                       End Sub)
        CreditTitle3.Dispatcher.Invoke(Sub()
                                           CreditTitles(2) = CreditTitle3.Text
                                       End Sub)
        Credit1.Dispatcher.Invoke(Sub()
                                      Credits(0) = Credit1.Text
                                  End Sub)
        Credit2.Dispatcher.Invoke(Sub()
                                      Credits(1) = Credit2.Text
                                  End Sub)
        Credit3.Dispatcher.Invoke(Sub()
                                      Credits(2) = Credit3.Text
                                  End Sub)
        ' An empty credit writes no element at all, and an empty credit title writes a credit with
        ' no title attribute. Import then matches credits by position among those written.
        For s = 0 To 2
            If Credits(s) IsNot Nothing AndAlso Credits(s) <> "" Then
                If CreditTitles(s) IsNot Nothing AndAlso CreditTitles(s) <> "" Then
                    Script.Add(New XElement("credit", New XAttribute("title", CreditTitles(s)), Credits(s)))
                Else
                    Script.Add(New XElement("credit", Credits(s)))
                End If
            End If
        Next
        Return Parody
    End Function

    Private Sub ChangeSource(sender As Object, e As RoutedEventArgs) Handles FilenameBox.TextChanged
        ResetChanges()
    End Sub

    Private Sub ChangeTitle(sender As Object, e As RoutedEventArgs) Handles MovieTitle.TextChanged
        ResetChanges()
    End Sub

    Private Sub ChangeCredit1(sender As Object, e As RoutedEventArgs) Handles Credit1.TextChanged
        ResetChanges()
    End Sub

    Private Sub ChangeCredit2(sender As Object, e As RoutedEventArgs) Handles Credit2.TextChanged
        ResetChanges()
    End Sub

    Private Sub ChangeCredit3(sender As Object, e As RoutedEventArgs) Handles Credit3.TextChanged
        ResetChanges()
    End Sub

    Private Sub ChangeCreditT1(sender As Object, e As RoutedEventArgs) Handles CreditTitle1.TextChanged
        ResetChanges()
    End Sub

    Private Sub ChangeCreditT2(sender As Object, e As RoutedEventArgs) Handles CreditTitle2.TextChanged
        ResetChanges()
    End Sub

    Private Sub ChangeCreditT3(sender As Object, e As RoutedEventArgs) Handles CreditTitle3.TextChanged
        ResetChanges()
    End Sub

    ''' <summary>
    ''' Gives a new template three empty credits and empty meta fields, but no output attribute and
    ''' no captions. Export writes no keywords or category, so those elements are gone once
    ''' ResetChanges stores an export over this template.
    ''' </summary>
    Private Function CreateNewTemplate(TemplateName As String) As XDocument
        Return New XDocument(New XDeclaration("1.0", "utf-8", "yes"),
                             New XElement("parody", New XAttribute("name", TemplateName), New XAttribute("source", ""),
                         New XElement("meta", New XElement("title", ""), New XElement("keywords", ""), New XElement("category", "")),
                         New XElement("credit", New XAttribute("title", ""), ""),
                         New XElement("credit", New XAttribute("title", ""), ""),
                         New XElement("credit", New XAttribute("title", ""), "")))
    End Function

    ''' <summary>
    ''' Source stays bound to the document passed in. The TextChanged handlers fired by the
    ''' assignments below replace Templates(SelectedIndex) with fresh exports, but reading still
    ''' continues from the original.
    ''' </summary>
    Private Sub Import(Source As XDocument)
        Dim FileSource As String = Source.Element("parody").Attribute("source").Value
        LoadVideo(FileSource)
        Output.Dispatcher.Invoke(Sub()
                                     ' An older document without an output attribute yields an
                                     ' empty box, so RenderVideo will ask for a path.
                                     Output.Text = If(Source.Element("parody").Attribute("output") IsNot Nothing AndAlso Source.Element("parody").Attribute("output").Value <> "", Source.Element("parody").Attribute("output").Value, "")
                                 End Sub)

        SyncLock Captions
            Captions.Clear()
            ' The start and end attributes must be present and hold invariant numbers, or Parse
            ' throws. The end values read here are recomputed from word counts by UnifyCaptions at
            ' the end.
            Captions.AddRange(Source.Element("parody").Elements("caption").Select(Function(s)
                                                                                      Return New Caption With {
                                                                                          .Content = s.Value,
                                                                                          .StartTime = Double.Parse(s.Attribute("start").Value, CultureInfo.InvariantCulture),
                                                                                          .EndTime = Double.Parse(s.Attribute("end").Value, CultureInfo.InvariantCulture)
                                                                                      }
                                                                                  End Function).ToArray())

        End SyncLock

        Dim Credits As XElement() = Source.Element("parody").Elements("credit").ToArray

        ' Credits are matched by position. When a template has fewer than three credits, or a
        ' credit has no title attribute, the matching boxes are left empty.
        For Each Box In {Credit1, Credit2, Credit3, CreditTitle1, CreditTitle2, CreditTitle3}
            Box.Dispatcher.Invoke(Sub() Box.Text = "")
        Next
        If Credits.Count >= 1 Then
            Credit1.Dispatcher.Invoke(Sub()
                                          Credit1.Text = Credits(0).Value
                                      End Sub)
            If Credits(0).Attribute("title") IsNot Nothing Then
                CreditTitle1.Dispatcher.Invoke(Sub()
                                                   CreditTitle1.Text = Credits(0).Attribute("title").Value
                                               End Sub)
            End If
        End If
        If Credits.Count >= 2 Then
            Credit2.Dispatcher.Invoke(Sub()
                                          Credit2.Text = Credits(1).Value
                                      End Sub)
            If Credits(1).Attribute("title") IsNot Nothing Then
                CreditTitle2.Dispatcher.Invoke(Sub()
                                                   CreditTitle2.Text = Credits(1).Attribute("title").Value
                                               End Sub)
            End If
        End If
        If Credits.Count >= 3 Then
            Credit3.Dispatcher.Invoke(Sub()
                                          Credit3.Text = Credits(2).Value
                                      End Sub)
            If Credits(2).Attribute("title") IsNot Nothing Then
                CreditTitle3.Dispatcher.Invoke(Sub()
                                                   CreditTitle3.Text = Credits(2).Attribute("title").Value
                                               End Sub)
            End If
        End If

        MovieTitle.Dispatcher.Invoke(Sub()
                                         ' Assumes meta and title exist, which both
                                         ' CreateNewTemplate and Export guarantee.
                                         If Source.Element("parody").Element("meta").Element("title").Value <> "" Then
                                             MovieTitle.Text = Source.Element("parody").Element("meta").Element("title").Value
                                         Else
                                             MovieTitle.Text = ""
                                         End If

                                     End Sub)

        ' Sorts, fixes end times and refreshes CaptionsList, and its ResetChanges stores the
        ' finished form over the template.
        UnifyCaptions()
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog() With {
            .Filter = "Parody Project Files (*.mdb)|*.mdb",
            .OverwritePrompt = True,
            .ValidateNames = True,
            .CheckPathExists = True,
            .AddExtension = True
        }
        If saveFileDialog.ShowDialog(Me) Then
            ' All templates are saved, not only the selected one. Each one already mirrors the
            ' form for as long as it was selected.
            ImportExport.Importer.Export(Templates, saveFileDialog.FileName)
        End If
    End Sub

    Private Sub ImportButton_Click(sender As Object, e As RoutedEventArgs) Handles ImportBUtton.Click
        Dim openFileDialog As New Microsoft.Win32.OpenFileDialog() With {
            .Filter = "Parody Project Files (*.mdb)|*.mdb",
            .Multiselect = False,
            .CheckFileExists = True,
            .ValidateNames = True,
            .CheckPathExists = True
        }
        If openFileDialog.ShowDialog(Me) Then
            ' Templates is replaced before the combo box is touched. Clearing Items raises
            ' SelectionChanged with no items, which only disables the form.
            Templates = ImportExport.Importer.Import(openFileDialog.FileName)
            Template.Dispatcher.Invoke(Sub()
                                           Template.Items.Clear()
                                           For Each Item In Templates
                                               Template.Items.Add(Item.Element("parody").Attribute("name").Value)
                                           Next
                                           ' Selecting index 0 raises SelectionChanged, which
                                           ' imports the first template into the form.
                                           Template.SelectedIndex = 0
                                       End Sub)
        End If
    End Sub

    ''' <summary>
    ''' End stops the whole process at once, including any render thread and any open edit windows.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        End
    End Sub

    Private Sub HardwareRenderButton_Click(sender As Object, e As RoutedEventArgs) Handles HardwareRenderButton.Click
        RenderVideo(True, True)
    End Sub

    Private Sub RenderButton_Click(sender As Object, e As RoutedEventArgs) Handles RenderButton.Click
        RenderVideo(True, False)
    End Sub

    ''' <summary>
    ''' MovieTitle.TextChanged is also handled by ChangeTitle, so each title edit runs ResetChanges
    ''' twice.
    ''' </summary>
    Private Sub MovieTitle_TextChanged(sender As Object, e As TextChangedEventArgs) Handles MovieTitle.TextChanged
        ResetChanges()
    End Sub

    Private Sub NewTemplate_Click(sender As Object, e As RoutedEventArgs) Handles NewTemplate.Click
        Dim TemplateName = InputBox("Template name:", "Name of template", "")
        If TemplateName IsNot Nothing AndAlso TemplateName <> "" Then
            Dim NewTemplate As XDocument = CreateNewTemplate(TemplateName)
            NewTemplate.Element("parody").Attribute("name").Value = TemplateName
            ' Added to Templates before Items, so when SelectionChanged fires on the new index the
            ' document is already there.
            Templates.Add(NewTemplate)

            Template.Dispatcher.Invoke(Sub()
                                           Template.Items.Add(TemplateName)
                                           Template.SelectedIndex = Template.Items.Count - 1
                                       End Sub)

            ResetChanges()
        End If
    End Sub

    ''' <summary>
    ''' With no items, the editing area is disabled and nothing is imported. A lost selection with
    ''' items left falls back to the first template.
    ''' </summary>
    Private Sub Template_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Template.SelectionChanged
        If Template.SelectedIndex = -1 OrElse Template.Items.Count = 0 Then
            ChangeableInterface.IsEnabled = False
        Else
            ChangeableInterface.IsEnabled = True
        End If
        If Template.SelectedIndex = -1 AndAlso Template.Items.Count > 0 Then
            ' Setting SelectedIndex raises SelectionChanged again, which imports template 0, and
            ' this call then goes on to import it once more.
            Template.SelectedIndex = 0
        ElseIf Template.SelectedIndex = -1 Then
            Exit Sub
        End If

        Import(Templates(Template.SelectedIndex))
    End Sub

    Private Sub DeleteTemplate_Click(sender As Object, e As RoutedEventArgs) Handles DeleteTemplate.Click
        Try
            If MsgBox("Are you sure you want to delete this template?", vbYesNo, "Confirm delete") = vbYes Then
                Template.Dispatcher.Invoke(Sub()
                                               ' Removing the selected combo item clears the
                                               ' selection, and the handler then reselects item 0
                                               ' and imports it. With nothing selected,
                                               ' RemoveAt(-1) throws and the empty Catch hides it.
                                               Templates.RemoveAt(Template.SelectedIndex)
                                               Template.Items.RemoveAt(Template.SelectedIndex)
                                           End Sub)

            End If
        Catch
        End Try
    End Sub

    Private Sub CopyTemplate_Click(sender As Object, e As RoutedEventArgs) Handles CopyTemplate.Click
        Dim TemplateName = InputBox("What is the new template name?", "New template name", "")
        If TemplateName IsNot Nothing AndAlso TemplateName <> "" Then
            Template.Dispatcher.Invoke(Sub()
                                           ' Serializing and reparsing gives a separate copy, so
                                           ' renaming or editing it leaves the source template
                                           ' unchanged.
                                           Dim NewTemplate As XDocument = XDocument.Parse(Templates(Template.SelectedIndex).ToString)
                                           NewTemplate.Element("parody").Attribute("name").Value = TemplateName
                                           Templates.Add(NewTemplate)

                                           Template.Items.Add(TemplateName)
                                           ' Templates.Count equals Items.Count here, because both
                                           ' lists just grew by one.
                                           Template.SelectedIndex = Templates.Count - 1

                                       End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Renders every template in turn on the UI thread, using each stored document as it stands, so
    ''' the window does not respond until all are done.
    ''' </summary>
    Private Sub BatchButton_Click(sender As Object, e As RoutedEventArgs) Handles BatchButton.Click
        Dim Instance As Integer = 0
        For Each Temp In Templates
            ' A local zero is passed instead of RenderedVideo, so batch runs never read or change
            ' the single-render flag.
            Module1.Render(Instance, Temp, Me, False)
        Next
    End Sub

    Private Sub Output_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Output.TextChanged
        ResetChanges()
    End Sub

    Private Sub PickOutput_Click(sender As Object, e As RoutedEventArgs) Handles PickOutput.Click
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog() With {
            .Filter = "MP4 Files (*.mp4)|*.mp4",
            .OverwritePrompt = True,
            .ValidateNames = True,
            .CheckPathExists = True,
            .AddExtension = True
        }
        Output.Dispatcher.Invoke(Sub()
                                     ' Presetting FileName opens the dialog at the current output
                                     ' path.
                                     saveFileDialog.FileName = Output.Text
                                 End Sub)
        If saveFileDialog.ShowDialog(Me) Then
            Output.Dispatcher.Invoke(Sub()
                                         Output.Text = saveFileDialog.FileName
                                     End Sub)
            ' Setting the same text raises no TextChanged, so this call makes sure the change is
            ' still recorded.
            ResetChanges()
        End If
    End Sub

    Private Sub Clock_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles Clock.MouseDoubleClick
        Try
            ' Cancel returns "", and TimeSpan.Parse throws on it. That error and any malformed
            ' time are swallowed, so the player is left where it was. "00:01:05.5" seeks to 65.5
            ' s.
            Dim Seek As TimeSpan = TimeSpan.Parse(InputBox("Seek to what time? hh:mm:ss.sss (00:00:01.1)", "Seek to time", Clock.Content))
            player.Dispatcher.Invoke(Sub()
                                         player.Pause()
                                         player.Position = Seek
                                     End Sub)
        Catch
        End Try
    End Sub
End Class
