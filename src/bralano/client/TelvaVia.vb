Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net.Sockets
Imports System.Net
Imports Microsoft.Vsa
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Vsa

Imports org.bralano.client
Imports org.bralano.excep
Imports org.bralano.log
Imports org.bralano.message
Imports org.bralano.util
Imports org.bralano.ui

namespace bralano.client
  
  ''' <summary>
  ''' TelvaVia is the main class to start in order to build an TALRORA client application.
  ''' This class is responsible for initializing all aspects of the client such as the user interface class.
  ''' This is also the class that should be subclassed to provide specific extension to the base client.
  ''' </summary>
  public class TelvaVia

    ''' <summary>True if TelvaVia allows for Multiple application, false if we're ever running only one application</summary>
    private mMultiApp as Boolean
    ''' <summary>List of all application launched by this client</summary>
    private apps as ArrayList = nothing
    ''' <summary>Static form instance of FormOpen (and only one instance of this exists when multiApp==TRUE)</summary>
    private fOpen as FormOpen = nothing
    ''' <summary>Static form instance of FormOpenURL (and only one instance of this exists when multiApp==TRUE)</summary>
    private fOpenUrl as FormOpenURL = nothing
    ''' <summary>Static form instance of FormAbout (and only one instance of this exists when multiApp==TRUE)</summary>
    private fAbout as FormAbout = nothing

    ''' <summary>
    ''' Windows Forms needs the main thread in a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()

      'Initialize application language.
      XUtil.setCurrentUICulture(System.Configuration.ConfigurationManager.AppSettings("lang"))

      'See if any URL or shortcut was passed as a command-line argument.
      dim args as string() = System.Environment.GetCommandLineArgs
      ' args(0) is the program path, so the link or shortcut file is args(1). A missing or blank
      ' argument starts the multi-application tray client instead.
      dim appArg as string = nothing
      if ((args.Length > 1) andalso (args(1) IsNot nothing) andalso (args(1).Trim().Length > 0)) then
        appArg = args(1).Trim()
        dim appArgLc as string = appArg.ToLower()
        dim url as string = nothing
        ' The scheme is tested on a lowercased copy, but the original text is kept as the URL so
        ' the rest keeps its casing. Anything not starting with "talrora:" or "xups:" is read as a
        ' shortcut file path.
        if ((appArgLc.StartsWith("talrora:")) orElse (appArgLc.StartsWith("xups:"))) then
          url = appArg
        else
          try
            dim serializer as XmlSerializer = new XmlSerializer(GetType(TALRORAShortcut))
            dim reader as FileStream = new FileStream(appArg, FileMode.Open, FileAccess.Read)
            dim readerSettings as XmlReaderSettings = new XmlReaderSettings()
            ' DTDs are rejected and no resolver is set, so a shortcut file cannot pull in external
            ' entities or other files while being parsed.
            readerSettings.DtdProcessing = DtdProcessing.Prohibit
            readerSettings.XmlResolver = nothing
            ' The file must have root element "application" with a "url" attribute, as declared by
            ' TALRORAShortcut.
            dim shortcut as TALRORAShortcut = ctype(serializer.Deserialize(XmlReader.Create(reader, readerSettings)), TALRORAShortcut)
            reader.Close()
            ' A missing attribute leaves url as Nothing. Each early return here leaves Main before
            ' Application.Run, so the process ends with no client created.
            if (shortcut.url is nothing) then
              MessageBox.Show(XClientResx.getString("shortcut-url-missing"), _
                "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
              return
            end if
            ' The URL is trimmed, so a value of only spaces counts as empty.
            url = shortcut.url.Trim()
            if (url.Length = 0) then
              MessageBox.Show(XClientResx.getString("shortcut-url-empty"), _
                "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
              return
            end if
          catch ex as Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            return
          end try
        end if

        dim appUri as TALRORAUri = nothing
        try
          ' TALRORAUri supplies the server URI, application name and parameters used below; a link it
          ' cannot parse ends the program the same way.
          appUri = new TALRORAUri(url)
        catch ex as Exception
          MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
          return
        end try
        
        'Initialize the client.
        dim client as TelvaVia = new TelvaVia(false)

        'Start the application.
        dim app as XClientApp = new XClientApp(appUri.serverUri, appUri.applicationName, appUri.applicationParams)
        ' A client started from an argument runs in single-application mode, so this app's exit
        ' ends the whole program.
        client.addApplication(app)
        app.startApp()
      else
        'Initialize the client.
        dim client as TelvaVia = new TelvaVia(true)
      end if

      'Setup the maximum connections to 4
      ServicePointManager.DefaultConnectionLimit = 4

      'Wait until application is exited (so that main UI thread won't exit)
      System.Windows.Forms.Application.Run()      

    end sub

    ''' <summary>Constructor</summary>
    public sub New(multiApp as Boolean)
      'Multi Applications flag
      mMultiApp = multiApp

      'Create Context Menu and icon in system tray
      Me.createNotifyIcon()

      'Initialize tool for Multi Apllications
      if mMultiApp = true then
        'Create app list
        Me.apps = new ArrayList()

        'Open the FormOpen
        fOpen = new FormOpen(Me)
        ' Showing FormOpen here also creates the window handle that onApplicationExit needs for
        ' Invoke.
        fOpen.Show()
      end if

    end sub


    ''' <summary>Add a brand new application to connect</summary>
    public sub addApplication(app as XClientApp)
      Debug.WriteLine("telvavia.addapplication: th=" & Thread.CurrentThread.GetHashCode())

      'Add EventHandler for application exit
      AddHandler app.AppExit, new EventHandler(AddressOf Me.onApplicationExit)

      'Add item into the manage Application menu and app list
      'if Multi Application tool is activated
      if mMultiApp = true then
        'Create terminate MenuItem
        dim appTerminateMi as MenuItem = _
            new MenuItem(XClientResx.getString("main-app-mi-terminate"))
        appTerminateMi.Index = 0
        AddHandler appTerminateMi.Click, new EventHandler(AddressOf appTerminate_Click)

        'Create Shortcut Menu Item
        dim appCreateShortcutMi as MenuItem = _
            new MenuItem(XClientResx.getString("main-app-mi-create-shortcut"))
        appCreateShortcutMi.Index = 1

        'Create new Menu Item sous menu to current application
        dim appSousMenu as MenuItem = _
            new MenuItem(app.applicationName, _
            new MenuItem() {appTerminateMi, appCreateShortcutMi})

        'Add App to client
        Me.curAppCtxMI.Enabled = false
        ' Submenus are appended to curAppCtxMI and apps in step, so a submenu's position equals
        ' the app's index in apps; appTerminate_Click and removeApplication rely on that.
        Me.curAppCtxMI.MenuItems.Add(appSousMenu)
        Me.curAppCtxMI.Enabled = true
        Me.apps.Add(app)
      end if
    end sub

    public sub removeApplication(app as XClientApp)
      Debug.WriteLine("telvavia.removeapplication: th=" & Thread.CurrentThread.GetHashCode())
      if mMultiApp then
        ' The index must be taken before removal. An app not in the list gives -1, and RemoveAt
        ' then throws ArgumentOutOfRangeException.
        dim index as Integer = Me.apps.IndexOf(app)
        'Remove application
        Me.curAppCtxMI.Enabled = false
        Me.curAppCtxMI.MenuItems.RemoveAt(index)
        Me.curAppCtxMI.Enabled = true
        Me.apps.Remove(app)
      end if
    end sub

    ''' <summary>
    ''' Method triggered when an application is exited.   If multiApp mode is enabled, the application is removed from the list of
    ''' running application and the TelvaVia object is not notified.   If  multiApp mode is not enabled, the whole 
    ''' application is shutdown.
    ''' </summary>
    private sub onApplicationExit(sender as object, e as EventArgs)
      dim app as XClientApp = ctype(sender, XClientApp)
      ' The menu is changed through fOpen.Invoke so removeApplication runs on the thread that owns
      ' the form; Invoke waits until it has finished. In single mode, one application exit ends
      ' the program.
      if (mMultiApp) then 
        'FormOpen must execute onApplicationExit, called CrossThread
        fOpen.Invoke(new RemoveApplicationDele(AddressOf Me.removeApplication), new Object() {app})
      else
        'Close all notifyIcon and exit application
        Me.talroraNotify.Dispose()
        Application.Exit()
      end if
    end sub


    ''' <summary>Terminate this application with the menu's application terminate</summary>
    private sub appTerminate_Click(sender as Object, e as EventArgs)
      Debug.WriteLine("telvavia.appterminate_click: th=" & Thread.CurrentThread.GetHashCode())
      'Get the application associated to this menuItem
      dim mi as MenuItem = ctype(sender, MenuItem)
      ' The parent submenu's Index is its position under curAppCtxMI, which matches the app's
      ' index in apps.
      dim app as XClientApp = ctype(Me.apps.Item(ctype(mi.Parent, MenuItem).Index), XClientApp)

      app.shutdownApp()
    end sub


    ''' <summary>
    ''' Create the Notify Icon and initialize all MenuItem
    ''' </summary>
    private sub createNotifyIcon()
      ' The counter starts at -1 so the first item gets Index 0; in single-application mode
      ' preferences becomes item 0.
      dim i as Integer = -1

      'Create all elements for notifyIcon
      components = new System.ComponentModel.Container()
      talroraNotify = new System.Windows.Forms.NotifyIcon(components)
      talroraNotifyCtxMenu = new System.Windows.Forms.ContextMenu()
      openCtxMI = new System.Windows.Forms.MenuItem()
      openUrlCtxMI = new System.Windows.Forms.MenuItem()
      curAppCtxMI = new System.Windows.Forms.MenuItem()
      bookmarkCtxMI = new System.Windows.Forms.MenuItem()
      prefCtxMI = new System.Windows.Forms.MenuItem()
      aboutCtxMI = new System.Windows.Forms.MenuItem()
      exitCtxMI = new System.Windows.Forms.MenuItem()

      if (Me.mMultiApp) then
        'Add menu and itemMenu, only if Multi-application is active
        i = i + 1
        openCtxMI.Index = i
        openCtxMI.Text = XClientResx.getString("main-icon-mi-open")

        i = i + 1
        openUrlCtxMI.DefaultItem = true
        openUrlCtxMI.Index = i
        openUrlCtxMI.Text = XClientResx.getString("main-icon-mi-openurl")

        i = i + 1
        curAppCtxMI.Index = i
        curAppCtxMI.Text = XClientResx.getString("main-icon-mi-curapp")

        i = i + 1
        bookmarkCtxMI.Index = i
        bookmarkCtxMI.Text = XClientResx.getString("main-icon-mi-bookmarks")
      end if

      'NO Multiapplication is required
      i = i + 1
      prefCtxMI.Index = i
      prefCtxMI.Text = XClientResx.getString("main-icon-mi-preferences")
      prefCtxMI.MenuItems.AddRange(new MenuItem() {new MenuItem(XClientResx.getString("main-pref-mi-viewlog")), _
            new MenuItem(XClientResx.getString("main-pref-mi-clearlog"))})

      i = i + 1
      aboutCtxMI.Index = i
      aboutCtxMI.Text = XClientResx.getString("main-icon-mi-about")

      i = i + 1
      exitCtxMI.Index = i
      exitCtxMI.Text = XClientResx.getString("main-icon-mi-exit")

      ' The AddRange order must match the Index values assigned above.
      if (Me.mMultiApp) then
        Me.talroraNotifyCtxMenu.MenuItems.AddRange(new MenuItem() {openCtxMI, openUrlCtxMI, _
            curAppCtxMI, bookmarkCtxMI, prefCtxMI, aboutCtxMI, exitCtxMI})
      else
        Me.talroraNotifyCtxMenu.MenuItems.AddRange(new MenuItem() {prefCtxMI, aboutCtxMI, exitCtxMI})
      end if


      'Initialize NotifyIcon
      talroraNotify.ContextMenu = talroraNotifyCtxMenu
      talroraNotify.Icon = My.Resources.talroraIcon
      talroraNotify.Text = XClientResx.getString("main-client")
      ' The icon is made visible last, after its menu, image and tooltip are set.
      talroraNotify.Visible = true
    end sub

    ''' <summary>
    ''' Show the FormOpen, and create it if necessary
    ''' </summary>
    private sub openCtxMI_Click(sender as Object, e as EventArgs) Handles openCtxMI.Click
      if (fOpen is nothing) then 
        fOpen = new FormOpen(Me)
      end if
      fOpen.Show()
    end sub

    ''' <summary>
    ''' Show the FormOpenURL, create it before if necessary
    ''' </summary>
    private sub openUrlCtxMI_Click(sender as Object, e as EventArgs) Handles openUrlCtxMI.Click
      if (fOpenUrl is nothing) then 
        fOpenUrl = new FormOpenURL(Me)
      end if
      fOpenUrl.Show()
    end sub


    private sub aboutCtxMI_Click(sender as Object, e as EventArgs) Handles aboutCtxMI.Click
      if (fAbout is nothing) then
        fAbout = new FormAbout()
      end if
      ' ShowDialog does not dispose the form on close, so the same FormAbout instance can be shown
      ' again.
      fAbout.ShowDialog()
    end sub

    private sub exitCtxMI_Click(sender as Object, e as EventArgs) Handles exitCtxMI.Click
      Debug.WriteLine("telvavia.exitctxmi_click: Exiting TelvaVia")
      ' Disposing the icon first removes it from the notification area at once, rather than
      ' leaving it until the pointer passes over it.
      Me.talroraNotify.Dispose()
      System.Windows.Forms.Application.Exit()
    end sub

    ''' <summary>
    ''' When double clicking the notify icon, we have two cases:
    ''' - if it's multi applications, will automatically open a Open URL window,
    ''' - if not multi applications, will show the About Window
    ''' </summary>
    private sub talroraNotify_DoubleClick(sender as Object, e as EventArgs) Handles talroraNotify.DoubleClick
      if (Me.mMultiApp) then
        if (Me.fOpenUrl is nothing) then fOpenUrl = new FormOpenURL(Me)
        fOpenUrl.Show()
      else 
        if fAbout is nothing then fAbout = new FormAbout()
        fAbout.ShowDialog()
      end if
    end sub

    ''' <summary>
    ''' Its signature matches removeApplication so it can be passed to Invoke.
    ''' </summary>
    private delegate sub RemoveApplicationDele(app as XClientApp)

#Region " Windows Form Designer generated code "

    private components as System.ComponentModel.IContainer


    ''' <summary>
    ''' WithEvents lets the Handles clauses above attach to whatever createNotifyIcon assigns to
    ''' these fields.
    ''' </summary>
    private WithEvents talroraNotify as System.Windows.Forms.NotifyIcon

    private WithEvents talroraNotifyCtxMenu as System.Windows.Forms.ContextMenu

    private WithEvents openCtxMI as System.Windows.Forms.MenuItem
    private WithEvents openUrlCtxMI as System.Windows.Forms.MenuItem
    private WithEvents curAppCtxMI as System.Windows.Forms.MenuItem
    private WithEvents bookmarkCtxMI as System.Windows.Forms.MenuItem
    private WithEvents prefCtxMI as System.Windows.Forms.MenuItem
    private WithEvents aboutCtxMI as System.Windows.Forms.MenuItem
    private WithEvents exitCtxMI as System.Windows.Forms.MenuItem

#End Region

  end class


  <XmlRoot("application")> _
  public class TALRORAShortcut
    <XmlAttribute()> public url as string
  end class

end namespace
