' Runs a two-stage installer window. At startup it hides the step indicators, and once loaded it
' picks icon sizes from the display's DPI scale. A click on the button runs a removal batch script
' and then an install batch script, revealing each step's bullet and text and advancing a
' three-step progress bar. DoEvents pumps the dispatcher so the window repaints between the
' blocking script runs. The size suffixes set by SetToolBarButtonsSize are shared with
' DoInstallAsync, which uses them to pick status icons. On success the window closes itself after
' a pause; on failure it returns to its initial hidden state so the user can try again.
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Public Class MainWindow

    '##############################################################
    'objects
    '##############################################################
    '##############################################################
    'objects
    '##############################################################

    '##############################################################
    'enums
    '##############################################################

    '##############################################################
    'enums
    '##############################################################

    '##############################################################
    'variables
    '##############################################################
    Private m_strExtraSmallImageSource As String = "16"
    ''' <summary>
    ''' The size strings are pixel-size suffixes in the icon PNG file names. The starting values are
    ''' the set for 100% scaling, and they stay in use if SetToolBarButtonsSize throws.
    ''' </summary>
    Private m_strSmallImageSource As String = "16"
    Private m_strLargeImageSource As String = "32"
    Private m_strExtraLargeImageSource As String = "48"

    '##############################################################
    'variables
    '##############################################################

    '##############################################################
    'foms and window handlers
    '##############################################################
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Runs at Initialized so the bar and step indicators are already hidden before the first
        ' render.
        Me.HideItems()
        'startup location wel nodig
        Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Runs at Loaded rather than Initialized because the window needs a presentation source
        ' before its device transform can be read.
        Me.SetToolBarButtonsSize()
    End Sub

    ''' <summary>
    ''' Callback queued by DoEvents. Setting Continue to False makes the nested PushFrame loop
    ''' return. Any argument that is not a DispatcherFrame makes the cast throw; that is caught and
    ''' Nothing is returned.
    ''' </summary>
    Public Function ExitFrame(f As Object) As Object
        Try
            CType(f, System.Windows.Threading.DispatcherFrame).Continue = False
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'This subroutine enables the user to continue its attempts to close the window and run background processes even when the UI is still processing.
    Public Sub DoEvents()
        Try
            Dim frame = New System.Windows.Threading.DispatcherFrame()
            ' ExitFrame is queued at Background priority, which is below input and render. The
            ' dispatcher therefore handles pending layout, drawing and input before the frame is
            ' stopped.
            System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrame), frame)
            ' PushFrame runs a nested message loop that blocks here until ExitFrame runs. Input is
            ' pumped too, so other handlers can run inside this call; DoInstallAsync disables
            ' btnOK before its first call.
            System.Windows.Threading.Dispatcher.PushFrame(frame)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetToolBarButtonsSize()
        Try
            ' M11 of the device transform is the horizontal scale factor: 1.0 at 96 DPI, 1.5 at
            ' 144 DPI and 2.0 at 192 DPI. It is read from Application.Current.MainWindow, not from
            ' Me.
            Dim m As System.Windows.Media.Matrix = PresentationSource.FromVisual(Windows.Application.Current.MainWindow).CompositionTarget.TransformToDevice

            ' At 150% scaling M11 is 1.5, so the first test fails and the second passes, giving
            ' suffixes 16/32/48/64. At 125% (1.25) the last branch applies and gives 16/16/32/48.
            If m.M11 >= 2.0 Then
                m_strExtraSmallImageSource = "32"
                m_strSmallImageSource = "48"
                m_strLargeImageSource = "64"
                m_strExtraLargeImageSource = "64"
            ElseIf m.M11 >= 1.5 Then
                m_strExtraSmallImageSource = "16"
                m_strSmallImageSource = "32"
                m_strLargeImageSource = "48"
                m_strExtraLargeImageSource = "64"
            Else
                m_strExtraSmallImageSource = "16"
                m_strSmallImageSource = "16"
                m_strLargeImageSource = "32"
                m_strExtraLargeImageSource = "48"
            End If

            ' Builds relative paths such as "Images/install_64.png" at 150% scaling. An image with
            ' each chosen suffix must exist under Images.
            imgInstall.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/install_" + m_strExtraLargeImageSource + ".png", UriKind.Relative))

            imgStatusbar_CurrentStatus.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/lock_open_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
            ' MaxHeight caps the status icon at 16 device-independent units. At higher scales the
            ' larger image then shows sharper, not bigger.
            imgStatusbar_CurrentStatus.MaxHeight = 16

            imgStatusbar_Progress.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/BelriRix_Logo_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
            bullet_Remove_Start.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/BelriRix_Logo_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
            bullet_Remove_End.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/BelriRix_Logo_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
            bullet_Install_Start.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/BelriRix_Logo_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
            bullet_Install_End.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/BelriRix_Logo_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))

            imgStatusbar_Progress.MaxHeight = 16
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resets the step UI to its starting look. Both startup and the Catch path in DoInstallAsync
    ''' use it. Width is set to 0 as well, because Hidden alone still reserves the bar's layout
    ''' space.
    ''' </summary>
    Private Sub HideItems()
        Me.textBlock_Remove_Start.Visibility = Visibility.Hidden
        Me.textBlock_Remove_End.Visibility = Visibility.Hidden
        Me.textBlock_Install_Start.Visibility = Visibility.Hidden
        Me.textBlock_Install_End.Visibility = Visibility.Hidden

        Me.WaitingProgressBar.Width = 0
        Me.WaitingProgressBar.Visibility = Visibility.Hidden

        Me.bullet_Remove_Start.Visibility = Visibility.Hidden
        Me.bullet_Remove_End.Visibility = Visibility.Hidden
        Me.bullet_Install_Start.Visibility = Visibility.Hidden
        Me.bullet_Install_End.Visibility = Visibility.Hidden
    End Sub
    '##############################################################
    'foms and window handlers
    '##############################################################

    '##############################################################
    'control handlers
    '##############################################################
    Private Sub button_Click(sender As Object, e As RoutedEventArgs)
        ' DoInstallAsync is an Async Sub, so the click handler returns at its first Await. Its
        ' exceptions are handled inside it.
        Me.DoInstallAsync()
    End Sub
    '##############################################################
    'control handlers
    '##############################################################

    '##############################################################
    'Glue
    '##############################################################
    Private Async Sub DoInstallAsync()
        ' The wait cursor and the disabled button stay in place for the whole run. Only the Catch
        ' path restores them; on success the window closes instead.
        Mouse.OverrideCursor = Cursors.Wait
        btnOK.IsEnabled = False
        Try
            Me.imgStatusbar_CurrentStatus.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/lock_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
            Me.lblStatusbar_CurrentStatus.Content = "Beveiligd installeren..."

            ' Activating the window and then switching Topmost on and off brings it to the front
            ' without leaving it pinned above other windows.
            Me.Activate()
            Me.Topmost = True
            Me.Topmost = False
        Catch ex As Exception
        End Try

        Try
            'Onderdelen worden stap voor stap aangehaald
            Me.textBlock_Remove_Start.Visibility = Visibility.Visible
            Me.bullet_Remove_Start.Visibility = Visibility.Visible
            Me.WaitingProgressBar.Visibility = Visibility.Visible
            Me.WaitingProgressBar.Minimum = 0
            Me.WaitingProgressBar.Value = 0
            ' Maximum 3 matches the three increments below: 1 before the removal script, 2 before
            ' the install script, and 3 after it, which fills the bar.
            Me.WaitingProgressBar.Maximum = 3
            Me.WaitingProgressBar.Width = 150

            Me.imgStatusbar_Progress.Visibility = Visibility.Visible
            Me.lblStatusBar_Progress.Visibility = Visibility.Visible
            ' Each change is followed by DoEvents to force a repaint. WaitForExit below blocks the
            ' UI thread, so nothing would be drawn until it returned.
            Me.DoEvents()
            Me.lblStatusBar_Progress.Content = "Installeren stap 1"
            Me.WaitingProgressBar.Value = Me.WaitingProgressBar.Value + 1
            Me.DoEvents()

            ' Both scripts are started with the process's current directory as their working
            ' directory, and that directory can differ from the executable's folder.
            Dim strCurrentPath As String = System.IO.Directory.GetCurrentDirectory()
            Dim processUNinstallMeldaVikInstaller As New Process()
            processUNinstallMeldaVikInstaller.StartInfo.WorkingDirectory = strCurrentPath
            processUNinstallMeldaVikInstaller.StartInfo.FileName = "MeldaVikInstaller4MeldaVik_Remove.bat"
            processUNinstallMeldaVikInstaller.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            processUNinstallMeldaVikInstaller.Start()
            ' Blocks the UI thread until the script exits. A script that ends with a failure code
            ' throws too, so control goes to the Catch block.
            processUNinstallMeldaVikInstaller.WaitForExit()
            ' A nonzero exit code becomes an exception that carries the script's file name and
            ' code. The message box in Catch then shows which script failed.
            If processUNinstallMeldaVikInstaller.ExitCode <> 0 Then Throw New Exception(processUNinstallMeldaVikInstaller.StartInfo.FileName & " is mislukt met foutcode " & processUNinstallMeldaVikInstaller.ExitCode)
            processUNinstallMeldaVikInstaller.Dispose()

            Me.bullet_Remove_End.Visibility = Visibility.Visible
            Me.textBlock_Remove_End.Visibility = Visibility.Visible
            Me.DoEvents()
            ' The Awaited delays return control to the dispatcher, so unlike WaitForExit they keep
            ' the window responsive during the pauses.
            Await Task.Delay(1000)

            Me.DoEvents()

            Me.lblStatusBar_Progress.Content = "Installeren stap 2"
            Me.WaitingProgressBar.Value = Me.WaitingProgressBar.Value + 1
            Me.DoEvents()

            Me.bullet_Install_Start.Visibility = Visibility.Visible
            Me.textBlock_Install_Start.Visibility = Visibility.Visible
            Me.DoEvents()
            Await Task.Delay(2000)

            ' The install script starts only after the removal script has exited with code 0; a
            ' failed removal never gets this far.
            Dim processInstallMeldaVikInstaller As New Process()
            processInstallMeldaVikInstaller.StartInfo.WorkingDirectory = strCurrentPath
            processInstallMeldaVikInstaller.StartInfo.FileName = "MeldaVikInstaller4MeldaVik_Install.bat"
            processInstallMeldaVikInstaller.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            processInstallMeldaVikInstaller.Start()
            processInstallMeldaVikInstaller.WaitForExit()
            If processInstallMeldaVikInstaller.ExitCode <> 0 Then Throw New Exception(processInstallMeldaVikInstaller.StartInfo.FileName & " is mislukt met foutcode " & processInstallMeldaVikInstaller.ExitCode)
            processInstallMeldaVikInstaller.Dispose()

            Me.WaitingProgressBar.Value = Me.WaitingProgressBar.Value + 1
            Me.lblStatusBar_Progress.Content = "Installeren stap 3"
            Me.lblStatusbar_CurrentStatus.Content = "Beveiligd installeren... gereed"
            Me.DoEvents()
            Await Task.Delay(2000)

            ' The final step's indicators are shown, then the bar is hidden. After the 3-second
            ' delay, Close ends the run.
            Me.bullet_Install_End.Visibility = Visibility.Visible
            Me.textBlock_Install_End.Visibility = Visibility.Visible
            Me.lblStatusBar_Progress.Content = "Dit venster sluit zich automatisch na 3 seconden"
            Me.lblInstall.Content = "Gereed"
            Me.WaitingProgressBar.Width = 0
            Me.WaitingProgressBar.Visibility = Visibility.Hidden
            Me.DoEvents()
            Await Task.Delay(3000)
            Me.Close()
        Catch ex As Exception
            ' A failed Start, a nonzero exit code from either script, or any UI error lands here.
            ' The handler re-enables btnOK, restores the cursor, shows the error icon and reports
            ' ex.Message. HideItems then resets the indicators, and a new click sets the bar back
            ' to 0 and restarts from step 1.
            Dim strMsg As String = "De installatie is niet gelukt. Neem contact op met BelriRix"
            Me.lblStatusbar_CurrentStatus.Content = strMsg
            Me.lblInstall.Content = "Installeren"

            Me.btnOK.IsEnabled = True
            Mouse.OverrideCursor = Cursors.Arrow
            Me.imgStatusbar_CurrentStatus.Source = New Windows.Media.Imaging.BitmapImage(New Uri("Images/error_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))

            strMsg = "DoInstallAsync fout" & Environment.NewLine & Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine & "Neem contact op met BelriRix"
            Windows.MessageBox.Show(strMsg, "BelriRix Installer 4 MeldaVik hoofdprogramma", MessageBoxButton.OK, MessageBoxImage.Asterisk, MessageBoxResult.OK)

            Me.HideItems()
            Me.lblStatusBar_Progress.Content = "Klik op 'Installeren' om opnieuw te starten of op 'X' om te sluiten"
        End Try
    End Sub
    '##############################################################
    'Glue
    '##############################################################
End Class
