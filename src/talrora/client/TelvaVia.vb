' Starts a tray-icon client in one of two modes, picked from the command line. With a non-blank
' first argument, Main takes it as a talrora:/xups: URI or as the path of an XML shortcut file,
' parses it into a TALRORAUri, then creates a single-application instance and starts that one app.
' With no argument, it creates a multi-application instance that shows FormOpen and lists running
' apps in a submenu of the tray menu. Every added app's AppExit event comes back to
' onApplicationExit, which either removes the app's menu entry or ends the process. In
' multi-application mode, the position of each app in the apps list must match the position of its
' submenu under curAppCtxMI.
Imports System.Configuration
Imports System.Collections
Imports org.talrora.util

Namespace talrora.client
Public Class TelvaVia
	''' <summary>
	''' Set once in the constructor; it decides the tray menu layout, whether the apps list and
	''' FormOpen exist, and what an app's exit does.
	''' </summary>
	Private mMultiApp As Boolean
	''' <summary>
	''' Created only in multi-application mode; entry i is the app whose submenu sits at index i
	''' under curAppCtxMI, because both gain and lose entries together.
	''' </summary>
	Private apps As ArrayList = Nothing

	''' <summary>
	''' Made where the icon is, on the main thread, to run the exit there.
	''' </summary>
	Private trayContext As New WindowsFormsSynchronizationContext()
	''' <summary>
	''' Forms are created on first use and then kept and reused.
	''' </summary>
	Private fOpen As FormOpen = Nothing
	Private fOpenUrl As FormOpenURL = Nothing
    Private fAbout As FormAbout = Nothing

	''' <summary>
	''' Windows Forms, and the tray icon made here, need a single-threaded apartment on the main
	''' thread.
	''' </summary>
	<STAThread()> _
	Public Shared Sub Main()
		'setting current ui culture
		XUtil.setCurrentUICulture(ConfigurationManager.AppSettings("lang"))
		' args(0) is the executable path, so args(1) is the first user argument.
		Dim args As String() = System.Environment.GetCommandLineArgs()
		If args.Length > 1 AndAlso args(1) IsNot Nothing AndAlso args(1).Trim().Length > 0 Then
			'multi application false
			Dim app As XClientApp
			Dim argUri As String = args(1).Trim()
			Dim sUri As String = argUri.ToLower()
			Dim XC As TelvaVia
			Dim appUri As TALRORAUri
			Dim appUrl As String = Nothing
			If sUri.StartsWith("talrora:") OrElse sUri.StartsWith("xups:") Then
                'simply use the specified uri string
                appUrl = argUri
            Else
                'the uri is probably a shortcut file path
                Dim shortcut As TALRORAShortcut
                ' Any failure to open or parse the file shows the error and returns before
                ' Application.Run, so the process ends.
                Try
                    'deserialize file
                    Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(TALRORAShortcut))
                    Dim fs As New System.IO.FileStream(argUri, IO.FileMode.Open, IO.FileAccess.Read)
                    shortcut = DirectCast(xs.Deserialize(fs), TALRORAShortcut)
                    fs.Close()
                    'url existance check
                    If shortcut.url Is Nothing Then
                        MessageBox.Show(XClientResx.getString("shortcut-url-missing"))
                        Return
                    End If
                    'url trimming
                    appUrl = shortcut.url.Trim()
                    'url lenght check
                    If appUrl.Length = 0 Then
                        MessageBox.Show(XClientResx.getString("shortcut-url-empty"))
                        Return
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                    Return
                End Try
            End If
            appUri = Nothing
            ' The TALRORAUri constructor is where a malformed URI fails; the message is shown and
            ' Main returns without starting anything.
            Try
                appUri = New TALRORAUri(appUrl)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return
            End Try
            'creating application
            XC = New TelvaVia(False)
            app = New XClientApp(appUri.serverUri, appUri.applicationName, appUri.applicationParams)
            'add the application, and start it
			XC.addApplication(app)
			app.startApp()
		Else
			'multi application true
			Dim XC As New TelvaVia(True)
		End If
		' Runs the message loop with no main form; it keeps going after forms close and stops only
		' through Application.Exit or Environment.Exit.
		System.Windows.Forms.Application.Run()
	End Sub
	
	''' <summary>
	''' mMultiApp must be set before createNotifyIcon, which reads it to build the menu.
	''' </summary>
	Public Sub New(ByVal multiApp As Boolean)
		'setting multi applciations
        Me.mMultiApp = multiApp
        createNotifyIcon()
        If mMultiApp Then
			'initialize application array
			Me.apps = New ArrayList()
			'show FormOpen
			Me.fOpen = New FormOpen(Me)
            Me.fOpen.Show()
        End If
	End Sub

	''' <summary>
	''' Attaches the exit handler in both modes; the menu entry and list entry are added only in
	''' multi-application mode.
	''' </summary>
	Public Sub addApplication(ByVal app As XClientApp)
		AddHandler app.AppExit, AddressOf onApplicationExit
		' Add the application to the notify icon context menu
		If mMultiApp Then
			' appTerminate_Click works from this item's parent, so the terminate item only has to
			' sit inside the app's submenu.
			Dim appMenu As New MenuItem(XClientResx.getString("main-app-mi-terminate"))
			appMenu.Index = 0	'mnu:app-terminate
			AddHandler appMenu.Click, AddressOf appTerminate_Click
			Dim createShortcutMenu As New MenuItem(XClientResx.getString("main-app-mi-create-shortcut"))
			createShortcutMenu.Index = 1	'mnu:app-create-shortcut

            ' Create the resulting menu item
            Dim menuAppItem As New MenuItem(app.applicationName, New MenuItem() {appMenu, createShortcutMenu})

            'Add the new menu item to the current application item (disabling the first to allow changes)
            curAppCtxMI.Enabled = False
			curAppCtxMI.MenuItems.Add(menuAppItem)
			curAppCtxMI.Enabled = True
			'Add the application inside the application array
			apps.Add(app)
		End If
	End Sub

	''' <summary>
	''' The app must be in the list: IndexOf would return -1 and RemoveAt would throw.
	''' </summary>
	Public Sub removeApplication(ByVal app As XClientApp)
		If mMultiApp Then
			Dim i As Integer = apps.IndexOf(app)
			' Remove menu item after application exit
			curAppCtxMI.Enabled = False
			curAppCtxMI.MenuItems.RemoveAt(i)
			curAppCtxMI.Enabled = True
			' Removing from both keeps them aligned; with apps A, B, C, removing B at index 1
			' moves C to index 1 in both the list and the menu.
			apps.Remove(app)
		End If
	End Sub

	''' <summary>
	''' Lets removeApplication be passed to Control.Invoke with the app as its only argument.
	''' </summary>
	Private Delegate Sub RemoveApplicationDele(ByVal app As XClientApp)

	Private Sub onApplicationExit(ByVal sender As Object, ByVal e As EventArgs)
		Dim app As XClientApp = DirectCast(sender, XClientApp)
		If mMultiApp Then
			' Invoke runs removeApplication on the thread that owns FormOpen and the tray menu,
			' and waits until it finishes.
			fOpen.Invoke(New RemoveApplicationDele(AddressOf removeApplication), New Object() {app})
		Else
			' No more applications running, exit the application as the exit menu does, on the
			' thread that owns the icon, so that disposing it takes it off the tray.
			trayContext.Post(Sub(state) exitCtxMI_Click(Me, EventArgs.Empty), Nothing)
			System.Windows.Forms.Application.Exit()
		End If
	End Sub

	''' <summary>
	''' Relies on the submenu-to-list alignment: the terminate item's parent is the app's submenu,
	''' and its Index is the app's position, so for the second app added pmi.Index is 1 and apps(1)
	''' is that app.
	''' </summary>
	Private Sub appTerminate_Click(ByVal sender As Object, ByVal e As EventArgs)
		'must find the app id
		Dim mi As MenuItem = DirectCast(sender, MenuItem)
		Dim pmi As MenuItem = DirectCast(mi.Parent, MenuItem)
		Dim app As XClientApp = DirectCast(Me.apps(pmi.Index), XClientApp)
		app.shutdownApp()
	End Sub

#Region "icon stuff"

    ''' <summary>
    ''' Owns the NotifyIcon so the icon is tied to this container's lifetime.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Private resources As System.Resources.ResourceManager

    Private WithEvents talroraNotify As System.Windows.Forms.NotifyIcon
    Private WithEvents talroraNotifyCtxMenu As System.Windows.Forms.ContextMenu
    Private WithEvents openCtxMI As System.Windows.Forms.MenuItem
    Private WithEvents openUrlCtxMI As System.Windows.Forms.MenuItem
    Private WithEvents curAppCtxMI As System.Windows.Forms.MenuItem
    Private WithEvents bookmarkCtxMI As System.Windows.Forms.MenuItem
    Private WithEvents prefCtxMI As System.Windows.Forms.MenuItem
    Private WithEvents aboutCtxMI As System.Windows.Forms.MenuItem
    Private WithEvents exitCtxMI As System.Windows.Forms.MenuItem

    Private Sub createNotifyIcon()
        ' Starts at -1 and is incremented before each use, so the first item gets 0: in multi mode
        ' open 0, open-URL 1, current apps 2, bookmarks 3, preferences 4, about 5, exit 6; in
        ' single mode preferences 0, about 1, exit 2.
        Dim index As Int32 = -1
        Me.components = New System.ComponentModel.Container()
        ' The tray icon image is read from the "TelvaVia" resources embedded in this assembly.
        Me.resources = New System.Resources.ResourceManager("TelvaVia", GetType(TelvaVia).Assembly)
        Me.talroraNotify = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.talroraNotifyCtxMenu = New System.Windows.Forms.ContextMenu()
        Me.openCtxMI = New System.Windows.Forms.MenuItem()
        Me.openUrlCtxMI = New System.Windows.Forms.MenuItem()
        Me.curAppCtxMI = New System.Windows.Forms.MenuItem()
        Me.bookmarkCtxMI = New System.Windows.Forms.MenuItem()
        Me.prefCtxMI = New System.Windows.Forms.MenuItem()
        Me.aboutCtxMI = New System.Windows.Forms.MenuItem()
        Me.exitCtxMI = New System.Windows.Forms.MenuItem()

        If mMultiApp Then
            index += 1
            Me.openCtxMI.Index = index	'mnu:app-open
            Me.openCtxMI.Text = XClientResx.getString("main-icon-mi-open")
            index += 1
            ' Marked as the default (bold) item; double-clicking the icon opens the same form in
            ' multi mode.
            Me.openUrlCtxMI.DefaultItem = True
            Me.openUrlCtxMI.Index = index	'mnu:app-open_url
            Me.openUrlCtxMI.Text = XClientResx.getString("main-icon-mi-openurl")
            index += 1
            Me.curAppCtxMI.Index = index
            Me.curAppCtxMI.Text = XClientResx.getString("main-icon-mi-curapp")
            index += 1
            Me.bookmarkCtxMI.Index = index
            Me.bookmarkCtxMI.Text = XClientResx.getString("main-icon-mi-bookmarks")
        End If
        index += 1
        Me.prefCtxMI.Index = index
        Me.prefCtxMI.Text = XClientResx.getString("main-icon-mi-preferences")
        Me.prefCtxMI.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {New System.Windows.Forms.MenuItem(XClientResx.getString("main-pref-mi-viewlog")), _
         New System.Windows.Forms.MenuItem(XClientResx.getString("main-pref-mi-clearlog"))})
        index += 1
        Me.aboutCtxMI.Index = index
        Me.aboutCtxMI.Text = XClientResx.getString("main-icon-mi-about")
        index += 1
        Me.exitCtxMI.Index = index	'mnu:app-exit
        Me.exitCtxMI.Text = XClientResx.getString("main-icon-mi-exit")

        ' Single mode leaves out open, open-URL, current apps and bookmarks, whose indices were
        ' never set.
        If mMultiApp Then
            Me.talroraNotifyCtxMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.openCtxMI, Me.openUrlCtxMI, Me.curAppCtxMI, Me.bookmarkCtxMI, _
             Me.prefCtxMI, Me.aboutCtxMI, Me.exitCtxMI})
        Else
            Me.talroraNotifyCtxMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.prefCtxMI, Me.aboutCtxMI, Me.exitCtxMI})
        End If

        Me.talroraNotify.ContextMenu = Me.talroraNotifyCtxMenu
        Me.talroraNotify.Icon = CType(resources.GetObject("talroraNotify.Icon"), System.Drawing.Icon)
        Me.talroraNotify.Text = XClientResx.getString("main-client")
        ' The icon stays in the tray until exitCtxMI_Click disposes it.
        Me.talroraNotify.Visible = True
    End Sub

    ''' <summary>
    ''' Only reachable in multi mode, where the constructor has already created fOpen, so the
    ''' existing form is shown again.
    ''' </summary>
    Private Sub openCtxMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles openCtxMI.Click
		If fOpen Is Nothing Then
			fOpen = New FormOpen(Me)
		End If
		fOpen.Show()
	End Sub

	Private Sub openUrlCtxMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles openUrlCtxMI.Click
		If fOpenUrl Is Nothing Then
			fOpenUrl = New FormOpenURL(Me)
		End If
		fOpenUrl.Show()
	End Sub

    Private Sub aboutCtxMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles aboutCtxMI.Click
        If fAbout Is Nothing Then
            fAbout = New FormAbout()
        End If
        ' ShowDialog blocks until the box closes; a modal form is hidden rather than disposed on
        ' close, so the same instance can be shown again.
        fAbout.ShowDialog()
    End Sub

    Private Sub exitCtxMI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exitCtxMI.Click
		' Disposing the icon first removes it from the tray instead of leaving it there after the
		' process ends.
		talroraNotify.Dispose()
		System.Windows.Forms.Application.Exit()
		' Application.Exit gives up when a form cancels its closing, as FormOpen and FormOpenURL
		' always do, and under Mono it ends no other thread's loop; so the process is ended here.
		System.Environment.Exit(0)
	End Sub

	''' <summary>
	''' Mirrors the menu: opens the URL form in multi mode, or shows the about box in single mode,
	''' where no open item exists.
	''' </summary>
	Private Sub talroraNotify_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles talroraNotify.DoubleClick
		'If I'm in multiApp mode, open an application
		'else show the about box
		If mMultiApp Then
			If fOpenUrl Is Nothing Then
				fOpenUrl = New FormOpenURL(Me)
			End If
			fOpenUrl.Show()
		Else
            If fAbout Is Nothing Then
                fAbout = New FormAbout()
            End If
            fAbout.ShowDialog()
		End If
	End Sub

#End Region
End Class
End Namespace
