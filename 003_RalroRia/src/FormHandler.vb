' Gives a borderless window its own title-bar behaviour by wiring handlers to the header images,
' caption labels and the close, size and minimize buttons passed to the constructor. The window is
' held as a late-bound Object, so every call on it (DragMove, KillMyTimers, Close,
' SaveWindowState) is resolved at run time. A single press on a header part drags the window. A
' quick second press, a double-click event or the size button flips it between maximized and
' normal. The maximized state is written to the application's registry key under the window's Name
' plus "Maximized", and the constructor reads it back so the window reopens maximized.
Imports System.Windows.Controls
Imports Microsoft.Win32

Public Class FormHandler
	''' <summary>
	''' The window being controlled. Members such as Title, Name, WindowState and KillMyTimers are
	''' looked up late-bound, so the object must supply them or the call fails at run time.
	''' </summary>
	Private m_oME As Object
	Private WithEvents FormHeaderCaption As Label
	Private SizeButtonImg As Image
	''' <summary>
	''' Set by a header press that counts as a second press; FormHeader_MouseUp reads it to decide
	''' whether to toggle maximize. Every header-part mouse-down clears it first.
	''' </summary>
	Private gbHeaderDoubleClicked As Boolean
	''' <summary>
	''' Tick count of the last left press on any of the three header parts. Because it is shared, a
	''' press on the caption followed quickly by one on the header image also counts as a double
	''' press.
	''' </summary>
	Private mnLastHeaderLeftButtonDown As Long
	Private WithEvents FormHeader As Image
	Private WithEvents FormSubHeaderCaption As Label
	Private WithEvents FormTopLeft As Image
	Private WithEvents xButton As Button
	Private WithEvents SizeButton As Button
	Private WithEvents MinButton As Button
	
    Public Sub New(oME As Object, oFormHeaderCaption As Label, oSizeButtonImg As Image, oFormHeader As Image, _
                    oFormSubHeaderCaption As Label, oFormTopLeft As Image, _
                    oxButton As Button, oSizeButton As Button, oMinButton As Button)

        Dim oKey As RegistryKey = RegCode.GetAppRegistryKey()

        m_oME = oME
        FormHeaderCaption = oFormHeaderCaption
        SizeButtonImg = oSizeButtonImg
        FormHeader = oFormHeader
        FormSubHeaderCaption = oFormSubHeaderCaption
        FormTopLeft = oFormTopLeft
        xButton = oxButton
        SizeButton = oSizeButton
        MinButton = oMinButton
        '***** Populate FormHeaderCaption with the form's Title ******
        FormHeaderCaption.Content = oME.Title
        ' A missing value defaults to "no", so only an explicit "yes" opens the window maximized
        ' and swaps the size button to its restore image.
        If oKey.GetValue(CStr(m_oME.Name + "Maximized"), "no") = "yes" Then
            m_oME.WindowState = System.Windows.WindowState.Maximized
            SizeButtonImg.Source = KHSkins.KHSkin.bgRstButtonImage
        End If

    End Sub
	
    Private Sub FormHeaderCaption_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeaderCaption.MouseDown
        Dim nCurTicks As Long

        m_oME.KillMyTimers(False)
        gbHeaderDoubleClicked = False
        '***** Code to resize form ******
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            nCurTicks = Now.Ticks
            ' If the clock reads earlier than the stored press, for example after a system time
            ' change, the stamp is reset and this press neither drags nor counts as a double
            ' press.
            If nCurTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = nCurTicks
                Exit Sub
            End If
            ' 2,000,000 ticks is 0.2 second. Presses at 10.00 s and 10.15 s are 1,500,000 ticks
            ' apart, a double press, so dragging is skipped. Presses at 10.00 s and 10.30 s are
            ' 3,000,000 apart, so the window drags.
            Dim bDoubleClicked As Boolean = (nCurTicks - mnLastHeaderLeftButtonDown < 2000000) '1000000 ticks equals a 0.1 sec, 4000000 = 2/5 sec
            mnLastHeaderLeftButtonDown = nCurTicks
            If Not bDoubleClicked Then
                m_oME.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If

        End If

    End Sub
	
	''' <summary>
	''' Labels raise a real double-click event, so the caption toggles here rather than through the
	''' flag.
	''' </summary>
	Private Sub FormHeaderCaption_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeaderCaption.MouseDoubleClick
		m_oME.KillMyTimers(False)
		'***** Code to maximize/restore form ******
		ToggleMax()
	End Sub
	
    Private Sub FormHeader_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        Dim nCurTicks As Long

        m_oME.KillMyTimers(False)
        gbHeaderDoubleClicked = False
        '***** Code to resize form ******
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            nCurTicks = Now.Ticks
            If nCurTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = nCurTicks
                Exit Sub
            End If
            Dim bDoubleClicked As Boolean = (nCurTicks - mnLastHeaderLeftButtonDown < 2000000) '1000000 ticks equals a 0.1 sec, 4000000 = 2/5 sec
            mnLastHeaderLeftButtonDown = nCurTicks
            If Not bDoubleClicked Then
                m_oME.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Image is not a Control and raises no MouseDoubleClick, so the header image toggles on the
    ''' release that follows a flagged double press.
    ''' </summary>
    Private Sub FormHeader_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp
        m_oME.KillMyTimers(False)
        '***** Code to maximize/restore form ******
        If gbHeaderDoubleClicked Then
            ToggleMax()
        End If

    End Sub

	
	Private Sub FormSubHeaderCaption_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormSubHeaderCaption.MouseDoubleClick
		m_oME.KillMyTimers(False)
		'***** Code to maximize/restore form ******
		ToggleMax()
	End Sub

    Private Sub FormSubHeaderCaption_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormSubHeaderCaption.MouseDown
        Dim nCurTicks As Long

        m_oME.KillMyTimers(False)
        gbHeaderDoubleClicked = False
        '***** Code to resize form ******
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            nCurTicks = Now.Ticks
            If nCurTicks < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = nCurTicks
                Exit Sub
            End If
            Dim bDoubleClicked As Boolean = (nCurTicks - mnLastHeaderLeftButtonDown < 2000000) '1000000 ticks equals a 0.1 sec, 4000000 = 2/5 sec
            mnLastHeaderLeftButtonDown = nCurTicks
            If Not bDoubleClicked Then
                m_oME.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If

        End If
    End Sub
	
	''' <summary>
	''' The top-left image only drags; it has no double-press handling.
	''' </summary>
	Private Sub FormTopLeft_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
		' *** Code to resize form ***
		m_oME.KillMyTimers(False)
		' *** Code to resize form ***
		If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            m_oME.DragMove()
        End If
    End Sub
	
	''' <summary>
	''' Only the close button passes True to KillMyTimers. Cancelled and HandleCancel are used if
	''' the window has them, and any exception is swallowed so Close still runs.
	''' </summary>
	Private Sub xButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles xButton.Click
		m_oME.KillMyTimers(True)
		Try	'*** If the form doesn't have a cancelled property, don't panic
			m_oME.Cancelled = True
		Catch ex As Exception
		End Try
		Try	'*** If the form doesn't have a HandleCancel property, don't panic
			m_oME.HandleCancel()
		Catch ex As Exception
		End Try
        m_oME.Close()
    End Sub
	
	Private Sub SizeButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SizeButton.Click
        m_oME.KillMyTimers(False)
        ToggleMax()
    End Sub
	
	''' <summary>
	''' Does nothing when there is no size button or it is hidden, which also disables maximizing by
	''' double-click. After flipping the state it swaps the button image to match and saves the
	''' result.
	''' </summary>
	Private Sub ToggleMax()
        If Not SizeButton Is Nothing Then
            If SizeButton.Visibility = Windows.Visibility.Visible Then
                If m_oME.WindowState = System.Windows.WindowState.Maximized Then
                    m_oME.WindowState = System.Windows.WindowState.Normal
                    SizeButtonImg.Source = KHSkins.KHSkin.bgMaxButtonImage
                Else
                    m_oME.WindowState = System.Windows.WindowState.Maximized
                    SizeButtonImg.Source = KHSkins.KHSkin.bgRstButtonImage
                End If
                SaveWindowState()
            End If
        End If
    End Sub
	
	Private Sub MinButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MinButton.Click
		' Minimizes only while the button is visible. The minimized state is not saved, so only
		' maximized or normal is kept across restarts.
		If MinButton.Visibility = Windows.Visibility.Visible Then
			m_oME.KillMyTimers(False)
            m_oME.WindowState = System.Windows.WindowState.Minimized
        End If
    End Sub
	
	''' <summary>
	''' Writes "yes" or "no" under the same value name the constructor reads, then lets the window
	''' save its own state through its SaveWindowState method.
	''' </summary>
	Private Sub SaveWindowState()
		Dim oKey As RegistryKey = RegCode.GetAppRegistryKey()
		If m_oME.WindowState = System.Windows.WindowState.Maximized Then
			oKey.SetValue(CStr(m_oME.Name + "Maximized"), "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oKey.SetValue(CStr(m_oME.Name + "Maximized"), "no", Microsoft.Win32.RegistryValueKind.String)
		End If
        m_oME.SaveWindowState()
    End Sub
	
End Class
