' Shows OMDb details for whatever title a UDP notification selects, in a small draggable window
' that can stay on top and keep its right edge fixed. m_UDP raises Selected with an ID, which is
' stored on m_Timer and fetched on its Tick through m_Jolie as XML. The original and local titles
' from that XML go to GetData, which queries m_Omdb, and FormatResult writes the chosen fields
' into txtResult. m_WindowWatcher events hide or close the window, marshalled to the UI thread.
' Loading reads clsSettings and clsConfig and turns notification on; closing turns it off and
' saves both.
Imports System.ComponentModel
Imports System.Threading
Imports System.Web
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Xml
Imports System.Xml.Linq
Imports SelectedInfo.winConfig

Partial Public Class MainWindow

    ' Helper classes
    Private m_IsDragging As Boolean = False
    ''' <summary>
    ''' Sends query-string commands such as notify and xml and returns a TCPResult whose HTTPResult
    ''' and RawData the handlers below check.
    ''' </summary>
    Private m_Jolie As New clsJolie
    Private m_Omdb As New clsOmdb
    ''' <summary>
    ''' Used as a one-shot delay: UDP_Selected puts the ID in Tag and starts it, and Tick stops it
    ''' first, so each start gives one fetch 50 ms later on the UI thread.
    ''' </summary>
    Private WithEvents m_Timer As New DispatcherTimer
    Private WithEvents m_UDP As New clsUdp
    Private WithEvents m_WindowWatcher As New clsWindowWatcher

    ' Common vars
    Private ProfilerClosed As Boolean = False

#Region "UI elements"

    ' // About menu
    Private Sub cmnuAbout_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuAbout.Click
        ' Topmost is cleared while the modal About dialog is open so this window does not sit
        ' above it, then restored to its earlier value.
        Try
            Dim WasTopMost As Boolean = Me.Topmost
            Me.Topmost = False

            Dim Win As New winAbout
            Win.ShowDialog()

            Me.Topmost = WasTopMost
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ' // Config menu
    Private Sub cmnuConfig_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuConfig.Click
        ' Same Topmost save and restore as the About menu, around the modal config dialog.
        Try
            Dim WasTopMost As Boolean = Me.Topmost
            Me.Topmost = False

            Dim Win As New winConfig
            Win.ShowDialog()

            Me.Topmost = WasTopMost
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ' // Exit menu
    Private Sub cmnuExit_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuExit.Click
        ' Closing runs MainWindow_Closing, which stops listeners and saves settings.
        Me.Close()
    End Sub

    ' // Help menu
    Private Sub cmnuHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuHelp.Click
        Try
            ' The help file must sit next to the executable; if it is missing, nothing happens and
            ' no error is shown.
            Dim AppRoot As String = My.Application.Info.DirectoryPath
            Dim HelpFile As String = String.Concat(AppRoot, "\SelectedInfo.chm")
            If IO.File.Exists(HelpFile) Then
                System.Diagnostics.Process.Start(HelpFile)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the setting changes here; the fixed right edge is applied by MainWindow_SizeChanged and
    ''' at load.
    ''' </summary>
    Private Sub cmnuRightAlign_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuRightAlign.Checked
        clsSettings.RightAlign = True
    End Sub

    Private Sub cmnuRightAlign_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuRightAlign.Unchecked
        clsSettings.RightAlign = False
    End Sub

    Private Sub cmnuSettings_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuSettings.Click
        ' Same Topmost save and restore as the About menu, around the modal settings dialog.
        Try
            Dim WasTopMost As Boolean = Me.Topmost
            Me.Topmost = False

            Dim Win As New winSettings
            Win.ShowDialog()

            Me.Topmost = WasTopMost
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This setting also decides in WindowWatcher_HidingStatusChanged whether the window is
    ''' minimized or hidden.
    ''' </summary>
    Private Sub cmnuShowInTaskbar_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuShowInTaskbar.Checked
        clsSettings.ShowInTaskbar = True
        Me.ShowInTaskbar = True
    End Sub

    Private Sub cmnuShowInTaskbar_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuShowInTaskbar.Unchecked
        clsSettings.ShowInTaskbar = False
        Me.ShowInTaskbar = False
    End Sub

    ''' <summary>
    ''' Stored in clsSettings so MainWindow_Loaded can restore it on the next start.
    ''' </summary>
    Private Sub cmnuTop_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuTop.Checked
        clsSettings.TopMost = True
        Me.Topmost = True
    End Sub

    Private Sub cmnuTop_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuTop.Unchecked
        clsSettings.TopMost = False
        Me.Topmost = False
    End Sub

#End Region

#Region "Main"

    ''' <summary>
    ''' Builds one line per enabled data field, with the title first, and replaces txtResult with
    ''' the trimmed text.
    ''' </summary>
    Private Sub FormatResult(Data As clsOmdb.OMDBobject)
        Try

            Dim TextLine As New Text.StringBuilder

            Dim MainTitle As String = Data.Title
            ' Year gets no line of its own; with it enabled, a title Alien and year 1979 give the
            ' first line "Alien (1979)".
            If clsConfig.DataFields(eDataFields.Year) Then
                MainTitle = String.Format("{0} ({1})", Data.Title, Data.Year)
            End If
            TextLine.AppendLine(MainTitle)

            ' Each index is mapped to its eDataFields name, so output lines follow the enum's
            ' numeric order. An index with no name in the enum gets Nothing from GetName and
            ' matches no Case.
            For i As Integer = 0 To 19
                If clsConfig.DataFields(i) Then

                    Select Case System.Enum.GetName(GetType(winConfig.eDataFields), i)
                        Case "Actors"
                            TextLine.AppendLine(String.Concat("Actors: ", Data.Actors))
                        Case "Awards"
                            TextLine.AppendLine(String.Concat("Awards: ", Data.Awards))
                        Case "BoxOffice"
                            TextLine.AppendLine(String.Concat("BoxOffice: ", Data.BoxOffice))
                        Case "Country"
                            TextLine.AppendLine(String.Concat("Country: ", Data.Country))
                        Case "Director"
                            ' Printed labels need not match the field names, e.g. Director prints
                            ' as Direction and Production as Studios.
                            TextLine.AppendLine(String.Concat("Direction: ", Data.Director))
                        Case "DVD"
                            TextLine.AppendLine(String.Concat("DVD release: ", Data.DVD))
                        Case "Genre"
                            TextLine.AppendLine(String.Concat("Genre: ", Data.Genre))
                        Case "imdbID"
                            TextLine.AppendLine(String.Concat("IMDb ID: ", Data.imdbID))
                        Case "imdbRating"
                            TextLine.AppendLine(String.Concat("IMDB rating: ", Data.imdbRating))
                        Case "imdbVotes"
                            TextLine.AppendLine(String.Concat("IMDb votes: ", Data.imdbVotes))
                        Case "Language"
                            TextLine.AppendLine(String.Concat("Language: ", Data.Language))
                        Case "Metascore"
                            TextLine.AppendLine(String.Concat("Metascore: ", Data.Metascore))
                        Case "Plot"
                            TextLine.AppendLine(String.Concat("Plot: ", Data.Plot))
                        Case "Production"
                            TextLine.AppendLine(String.Concat("Studios: ", Data.Production))
                        Case "Rated"
                            TextLine.AppendLine(String.Concat("Rated: ", Data.Rated))
                        Case "Released"
                            TextLine.AppendLine(String.Concat("US Release: ", Data.Released))
                        Case "Runtime"
                            TextLine.AppendLine(String.Concat("Runtime: ", Data.Runtime))
                        Case "Type"
                            TextLine.AppendLine(String.Concat("Type: ", Data.Type))
                        Case "Writer"
                            TextLine.AppendLine(String.Concat("Writing: ", Data.Writer))
                    End Select

                End If
            Next

            ' Trim drops the newline left by the last AppendLine.
            txtResult.Text = TextLine.ToString.Trim

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Title and OriginalTitle arrive URL-encoded from m_Timer_Tick. Up to four lookups run in
    ''' order: original title with year, original without year, title with year, title without year,
    ''' stopping at the first with a non-Nothing Title.
    ''' </summary>
    Private Sub GetData(Title As String, OriginalTitle As String, Year As String)
        Try

            ' DecodedTitle follows whichever title was last queried and is compared with the found
            ' title below.
            Dim DecodedTitle As String = HttpUtility.UrlDecode(OriginalTitle)

            Dim Data As clsOmdb.OMDBobject = Nothing
            ' An empty original title skips straight to the local title lookups.
            If OriginalTitle <> String.Empty Then
                Data = m_Omdb.GetOmdbData(OriginalTitle, Year)
                If Data.Title Is Nothing Then
                    ' Not found, trying without year
                    Data = m_Omdb.GetOmdbData(OriginalTitle, "")
                End If
            End If

            ' Data is still Nothing here only when the original title was empty.
            If Data Is Nothing OrElse Data.Title Is Nothing Then
                DecodedTitle = HttpUtility.UrlDecode(Title)
                Data = m_Omdb.GetOmdbData(Title, Year)
                If Data.Title Is Nothing Then
                    Data = m_Omdb.GetOmdbData(Title, "")
                End If
            End If

            ' A Nothing Title after all attempts means OMDb had no match; the text turns dark red.
            If Data.Title Is Nothing Then
                ' Not found
                txtResult.Text = String.Format("{0}{1}Not found in OMDb", HttpUtility.UrlDecode(Title), vbNewLine)
                txtResult.Foreground = Brushes.DarkRed
                txtResult.Background = Brushes.White
            Else
                FormatResult(Data)
                txtResult.Foreground = Brushes.Black

                ' The match check ignores case. If year 1979 was asked for but only the yearless
                ' query found the entry, with year 1980, the background turns MistyRose to mark
                ' the result as unverified.
                If (Year <> Data.Year OrElse DecodedTitle.ToLower <> Data.Title.ToLower) Then
                    ' Verify data - year and title has to match to be marked as verified
                    txtResult.Background = Brushes.MistyRose
                Else
                    txtResult.Background = Brushes.White
                End If
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Listeners stop first, so no events arrive while the window shuts down.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Try

            m_UDP.StopListening()
            m_WindowWatcher.StopWatching()

            ' When the watcher has already reported ProfilerClosed, the notify-off request is
            ' skipped.
            If Not ProfilerClosed Then
                ' Stop notification
                Dim Request As String = "?cmd=""notify""&udpon=""false"""
                m_Jolie.GetResult(Request)
            End If

            ' Both are saved on every close, including the close from a failed Ping at load.
            clsSettings.Save()
            clsConfig.Save()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        Try

            ' Settings must load before Ping and the position code below read them. If Ping fails,
            ' the window closes without starting any listener.
            clsSettings.Load()
            clsConfig.Load()

            ' Jolie handshake - here it is verified that Jolie is installed properly as well
            If clsJolie.Ping("1.21") Then

                ' Top most flag
                If clsSettings.TopMost Then
                    Me.Topmost = True
                    cmnuTop.IsChecked = True
                End If

                ' Location
                If clsSettings.Top >= 0 Then
                    ' A Top below zero counts as no saved position, and the default placement is
                    ' kept.
                    If clsSettings.RightAlign Then
                        cmnuRightAlign.IsChecked = True
                        Me.Top = clsSettings.Top
                        ' With right align, Left is worked back from the saved edge: an edge of
                        ' 900 and a width of 300 give a Left of 600.
                        Me.Left = clsSettings.RightEdge - Me.Width
                    Else
                        Me.Left = clsSettings.Left
                        Me.Top = clsSettings.Top
                    End If
                End If

                cmnuShowInTaskbar.IsChecked = clsSettings.ShowInTaskbar

                txtResult.Text = String.Format("Ixvaza Software presents{0}SelectedInfo", vbNewLine)

                ' Start watching windows
                m_WindowWatcher.StartWatching()

                ' Main timer interval - gets data from Jolie
                m_Timer.Interval = New TimeSpan(0, 0, 0, 0, 50)

                ' Start notification
                Dim Request As String = "?cmd=""notify""&udpon=""true"""
                ' UDP listening starts only after a 200 reply. Any other status is thrown and
                ' shown, and a Nothing reply skips listening without any message.
                Dim Output As TCPResult = m_Jolie.GetResult(Request)
                If Output IsNot Nothing Then
                    If Output.HTTPResult = "200" Then
                        m_UDP.StartListening()
                    Else
                        Throw New Exception(Output.Description)
                    End If
                End If
            Else
                Me.Close()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The flag tells the mouse-up handler that a move may have happened. DragMove does not return
    ''' until the button is released.
    ''' </summary>
    Private Sub MainWindow_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        Try
            m_IsDragging = True
            Me.DragMove()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonUp
        Try
            If m_IsDragging Then
                m_IsDragging = False
                ' Records the right edge after a move: a Left of 100 and a width of 300 store 400.
                clsSettings.RightEdge = CInt(Me.Left + Me.ActualWidth)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            If clsSettings.RightAlign AndAlso clsSettings.RightEdge >= 0 Then
                ' This keeps the right edge fixed as the content resizes: an edge of 400 and a new
                ' width of 350 give a Left of 50. A negative edge means none has been stored yet.
                Me.Left = clsSettings.RightEdge - Me.ActualWidth
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The timer stops first, so the request runs only once per start.
    ''' </summary>
    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        Try

            ' Stop timer
            m_Timer.Stop()

            ' Get data
            Dim ProductionID As String = CStr(m_Timer.Tag)
            ' Asks for the XML of the production ID stored in Tag by UDP_Selected.
            Dim Request As String = String.Format("?cmd=""xml""&pid=""{0}""&sync=""now""&pers=""true""", ProductionID)
            Dim Output As TCPResult = m_Jolie.GetResult(Request)

            ' Any status other than 200 is thrown and shown through clsError.
            If Output.HTTPResult = "200" Then

                ' Parse Xml
                Dim DVD As XDocument = XDocument.Parse(Output.RawData)

                ' Is Boxset?
                Dim Contents As XElement = DVD.Element("DVD").Element("BoxSet").Element("Contents")

                ' Titles
                Dim OriginalTitle As String = HttpUtility.UrlEncode(DVD.Element("DVD").Element("OriginalTitle").Value)
                Dim Title As String = HttpUtility.UrlEncode(DVD.Element("DVD").Element("Title").Value)
                Dim Year As String = DVD.Element("DVD").Element("ProductionYear").Value

                ' Get data
                If Contents.Descendants.Count <= 1 Then
                    ' One or fewer descendants under BoxSet/Contents is treated as a single title;
                    ' more means a boxset, for which no lookup is made.
                    GetData(Title, OriginalTitle, Year)
                Else
                    txtResult.Text = String.Format("{0}{1}Boxset - no data", HttpUtility.UrlDecode(Title), vbNewLine)
                    txtResult.Foreground = Brushes.DarkBlue
                End If

            Else
                Throw New Exception(Output.Description)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub


    ' Be aware: This code runs asynchronously in a separate thread
    ' Cross thread access occurs and so must be marshalled to the main thread
    Private Delegate Sub DlgWindowWatcher_HidingStatusChanged(NeedsHiding As Boolean)
    ''' <summary>
    ''' Dispatcher.Invoke re-enters this same method on the UI thread and waits for it to finish.
    ''' </summary>
    Private Sub WindowWatcher_HidingStatusChanged(NeedsHiding As Boolean) Handles m_WindowWatcher.HidingStatusChanged
        Try
            If Not Me.Dispatcher.CheckAccess Then
                Me.Dispatcher.Invoke(New DlgWindowWatcher_HidingStatusChanged(AddressOf WindowWatcher_HidingStatusChanged), NeedsHiding)
            Else
                ' When the window is in the taskbar it is minimized and restored; otherwise it is
                ' hidden and shown, since a minimized window outside the taskbar would have no
                ' visible entry.
                If clsSettings.ShowInTaskbar Then
                    If NeedsHiding Then
                        Me.WindowState = Windows.WindowState.Minimized
                    Else
                        Me.WindowState = Windows.WindowState.Normal
                    End If
                Else
                    If NeedsHiding Then
                        Me.Visibility = Windows.Visibility.Hidden
                    Else
                        Me.Visibility = Windows.Visibility.Visible
                    End If
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ' Be aware: This code runs asynchronously in a separate thread
    ' Cross thread access occurs and so must be marshalled to the main thread
    Private Delegate Sub DlgWindowWatcher_ProfilerClosed()
    Private Sub WindowWatcher_ProfilerClosed() Handles m_WindowWatcher.ProfilerClosed
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.Invoke(New DlgWindowWatcher_ProfilerClosed(AddressOf WindowWatcher_ProfilerClosed))
        Else
            Try
                ' Setting the flag before Close makes MainWindow_Closing skip the notify-off
                ' request.
                ProfilerClosed = True
                Me.Close()
            Catch ex As Exception
                clsError.ShowError(ex)
            End Try
        End If
    End Sub

    ' Be aware: This code runs asynchronously in a separate thread
    ' Cross thread access occurs and so must be marshalled to the main thread
    Private Sub UDP_Selected(ID As String) Handles m_UDP.Selected
        Try
            txtResult.Text = "[working]"
            txtResult.Foreground = Brushes.Green
            txtResult.Background = Brushes.White

            ' Get data
            m_Timer.Tag = ID
            ' Tag is read only when the timer ticks, so a second selection before the tick
            ' replaces the ID that will be fetched.
            m_Timer.Start() ' !!! Forces ui_thread access
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

#End Region

End Class
