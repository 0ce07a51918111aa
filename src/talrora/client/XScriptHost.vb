' Hosts a session's JScript and VB scripts in two script engines, each created on the first script
' in its language. Creating an engine also starts one background compiler thread. Script add,
' update and remove calls, and component expose and unexpose calls, each change an engine under
' its lock and reset it if it is running. compile() only wakes the thread, which recompiles and
' runs each changed engine. execScript then calls on<event> through reflection on the compiled
' assembly. The engine objects act as locks shared by calling threads, the compiler thread and
' execScript.
Imports System.Threading
Imports Microsoft.Vsa
Imports org.talrora.util
Imports org.talrora.ui
Imports org.talrora.message

Namespace talrora.client
Public Class XScriptHost
	Private sess As XUserSession = Nothing
	''' <summary>
	''' An auto-reset event, so several compile() calls made before the thread wakes produce one
	''' pass.
	''' </summary>
	Private compileSignal As AutoResetEvent = Nothing
	Private compilerThread As Thread = Nothing
	Private jsEngine As IVsaEngine = Nothing
	Private vbsEngine As IVsaEngine = Nothing
	''' <summary>
	''' Records the source for each selector; a selector found here is routed to the JScript engine,
	''' and any other to the VB engine.
	''' </summary>
	Private jsScriptTbl As Hashtable = Nothing
	Private vbsScriptTbl As Hashtable = Nothing
	''' <summary>
	''' Keyed by component id; ids starting with "_" are never added. Kept even before any engine
	''' exists, so the engines can be seeded later.
	''' </summary>
	Private exposedComps As Hashtable = Nothing

	Public Sub New(ByVal session As XUserSession)
		sess = session
		exposedComps = New Hashtable()
	End Sub

	Public ReadOnly Property initialized() As Boolean
		Get
			' Becomes true once the compiler thread is created and stays true; the thread runs for
			' the process's life.
			Return Not compilerThread Is Nothing
		End Get
	End Property

	Private Sub initHost()
		compileSignal = New AutoResetEvent(False)
		compilerThread = New Thread(New ThreadStart(AddressOf compileScriptsMethod))
		' A background thread, so its endless loop does not keep the process alive after the UI
		' exits.
		compilerThread.IsBackground = True
		compilerThread.Start()
	End Sub

	Private Sub initJSEngine()
		jsScriptTbl = New Hashtable()
		' Set up in a local and published last, since the compiler thread reads the field
		' without waiting for this.
		Dim engine As IVsaEngine = New Microsoft.JScript.Vsa.VsaEngine()
		engine.RootMoniker = "org.talrora://jsEngine"
		engine.Site = New XJScriptSite(sess)
		engine.InitNew()
		engine.RootNamespace = "org.talrora.client"
		engine.Name = "talroraJSEngine"
		' The JScript engine references base.dll and sul.dll by full path under the application
		' base directory, while the VB engine uses bare file names.
		Dim refItem As IVsaReferenceItem = DirectCast(engine.Items.CreateItem(AppDomain.CurrentDomain.BaseDirectory & "base.dll", VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
		refItem.AssemblyName = AppDomain.CurrentDomain.BaseDirectory & "base.dll"
		refItem = DirectCast(engine.Items.CreateItem(AppDomain.CurrentDomain.BaseDirectory & "sul.dll", VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
		refItem.AssemblyName = AppDomain.CurrentDomain.BaseDirectory & "sul.dll"
		' Components exposed before this engine existed are added now, so exposing components
		' before or after the first script gives the same result.
		For Each entry As DictionaryEntry In exposedComps
			addGlobalItem(DirectCast(entry.Value, XComponent), engine)
		Next
		jsEngine = engine
	End Sub

	Private Sub initVBSEngine()
		vbsScriptTbl = New Hashtable()
		' Published last, as in initJSEngine.
		Dim engine As IVsaEngine = New Microsoft.VisualBasic.Vsa.VsaEngine()
		engine.RootMoniker = "org.talrora://vbsEngine"
		engine.Site = New XVBScriptSite(sess)
		engine.InitNew()
		engine.RootNamespace = "org.talrora.client"
		engine.Name = "talroraVBSEngine"
		Dim refItem As IVsaReferenceItem = DirectCast(engine.Items.CreateItem("base.dll", VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
		refItem.AssemblyName = "base.dll"
		refItem = DirectCast(engine.Items.CreateItem("sul.dll", VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
		refItem.AssemblyName = "sul.dll"
		For Each entry As DictionaryEntry In exposedComps
			addGlobalItem(DirectCast(entry.Value, XComponent), engine)
		Next
		vbsEngine = engine
	End Sub

	Private Sub compileScriptsMethod()
		Do
			' A Set that arrives during a pass leaves the event signalled, so one more pass
			' follows.
			compileSignal.WaitOne()
			If jsEngine IsNot Nothing Then
				SyncLock jsEngine
					' Only engines changed since their last compile are rebuilt; a running engine
					' must be reset before it can recompile.
					If jsEngine.IsDirty Then
						Try
							If jsEngine.IsRunning Then
								jsEngine.Reset()
							End If
							' Run happens only after a successful compile; a failed compile or a
							' VsaException leaves the engine not running, so execScript returns
							' Nothing until a later pass succeeds.
							If jsEngine.Compile() Then
								jsEngine.Run()
							End If
						Catch jsEx As VsaException
						End Try
					End If
				End SyncLock
			End If
			If vbsEngine IsNot Nothing Then
				SyncLock vbsEngine
					If vbsEngine.IsDirty Then
						Try
							If vbsEngine.IsRunning Then
								vbsEngine.Reset()
							End If
							If vbsEngine.Compile() Then
								vbsEngine.Run()
							End If
						Catch vbsEx As VsaException
						End Try
					End If
				End SyncLock
			End If
		Loop
	End Sub

	Public Sub exposeComponent(ByVal comp As XComponent)
		' The id must be non-empty, or Chars(0) throws; an id starting with "_" is skipped, but
		' its children are still walked.
		If comp.id.Chars(0) <> "_"c Then
			' Exposing the same id again replaces the entry, and its engine items, instead of
			' throwing.
			If exposedComps.Contains(comp.id) Then
				If jsEngine IsNot Nothing Then
					removeGlobalItem(comp, jsEngine)
				End If
				If vbsEngine IsNot Nothing Then
					removeGlobalItem(comp, vbsEngine)
				End If
			End If
			' The indexer adds a new entry or overwrites an existing one.
			exposedComps(comp.id) = comp
			If jsEngine IsNot Nothing Then
				addGlobalItem(comp, jsEngine)
			End If
			If vbsEngine IsNot Nothing Then
				addGlobalItem(comp, vbsEngine)
			End If
		End If
		Dim child As XComponent
		' Recurses over the whole subtree, so exposing a container exposes every descendant that
		' has a usable id.
		For Each child In comp.children
			exposeComponent(child)
		Next
	End Sub

	Public Sub unexposeComponent(ByVal comp As XComponent)
		If comp.id.Chars(0) <> "_"c Then
			' Removing an id that is not present leaves the table unchanged.
			exposedComps.Remove(comp.id)
			If jsEngine IsNot Nothing Then
				removeGlobalItem(comp, jsEngine)
			End If
			If vbsEngine IsNot Nothing Then
				removeGlobalItem(comp, vbsEngine)
			End If
		End If
		Dim child As XComponent
		For Each child In comp.children
			unexposeComponent(child)
		Next
	End Sub

	Private Sub addGlobalItem(ByVal comp As XComponent, ByVal engine As IVsaEngine)
		Dim globalItem As IVsaGlobalItem
		SyncLock engine
			' A running engine cannot take new items; after the reset it stays stopped, and
			' execScript finds nothing, until the next compile pass.
			If engine.IsRunning Then
				engine.Reset()
			End If
			globalItem = DirectCast(engine.Items.CreateItem(comp.id, VsaItemType.AppGlobal, VsaItemFlag.None), IVsaGlobalItem)
			' Every global is typed as XComponent and named by the component id, so scripts refer
			' to components by their ids.
			globalItem.TypeString = "org.talrora.ui.XComponent"
		End SyncLock
	End Sub

	Private Sub removeGlobalItem(ByVal comp As XComponent, ByVal engine As IVsaEngine)
		SyncLock engine
			If engine.IsRunning Then
				engine.Reset()
			End If
			engine.Items.Remove(comp.id)
		End SyncLock
	End Sub

	Public Sub addScript(ByVal selectorId As String, ByVal script As String, ByVal lang As String)
		Dim engine As IVsaEngine = Nothing
		' Only a normalized "JavaScript" goes to the JScript engine; every other language goes to
		' the VB engine.
		lang = ScriptElem.normalizeLang(lang)
		If lang = "JavaScript" Then
			If jsEngine Is Nothing Then
				initJSEngine()
			End If
			engine = jsEngine
		Else
			If vbsEngine Is Nothing Then
				initVBSEngine()
			End If
			engine = vbsEngine
		End If
		' The thread starts after an engine exists; it checks each engine field for Nothing on
		' every pass anyway.
		If Not initialized Then
			initHost()
		End If
		' The script becomes a code item named after the selector, recorded in its language's table.
		SyncLock engine
			If engine.IsRunning Then
				engine.Reset()
			End If
			' The code item is named after the selector; execScript later looks up the type
			' RootNamespace.selectorId, for example "org.talrora.client.btn1" for selector "btn1".
			Dim codeItem As IVsaCodeItem = DirectCast(engine.Items.CreateItem(selectorId, VsaItemType.Code, VsaItemFlag.None), IVsaCodeItem)
			codeItem.SourceText = script
			Dim scriptTbl As Hashtable = If(engine Is jsEngine, jsScriptTbl, vbsScriptTbl)
			scriptTbl(selectorId) = script
		End SyncLock
	End Sub

	Public Sub updateScript(ByVal selectorId As String, ByVal script As String)
		Dim engine As IVsaEngine = Nothing
		' The selector must have been added with addScript; if no VB engine exists and the
		' selector is not a JScript one, engine is Nothing and SyncLock throws.
		If jsScriptTbl IsNot Nothing AndAlso jsScriptTbl.Contains(selectorId) Then
			engine = jsEngine
		Else
			engine = vbsEngine
		End If
		SyncLock engine
			If engine.IsRunning Then
				engine.Reset()
			End If
			DirectCast(engine.Items.Item(selectorId), IVsaCodeItem).SourceText = script
			Dim scriptTbl As Hashtable = If(engine Is jsEngine, jsScriptTbl, vbsScriptTbl)
			scriptTbl(selectorId) = script
		End SyncLock
	End Sub

	Public Sub removeScript(ByVal selectorId As String)
		Dim engine As IVsaEngine = Nothing
		If jsScriptTbl IsNot Nothing AndAlso jsScriptTbl.Contains(selectorId) Then
			engine = jsEngine
		Else
			engine = vbsEngine
		End If
		SyncLock engine
			If engine.IsRunning Then
				engine.Reset()
			End If
			engine.Items.Remove(selectorId)
			Dim scriptTbl As Hashtable = If(engine Is jsEngine, jsScriptTbl, vbsScriptTbl)
			scriptTbl.Remove(selectorId)
		End SyncLock
	End Sub

	Public Sub compile()
		' Only signals the thread and returns; compilation is asynchronous, and compileSignal
		' exists only after the first addScript.
		compileSignal.Set()
	End Sub

	''' <summary>
	''' Calls on&lt;Event&gt;(ev) of the script's type, RootNamespace.selectorId, in the engine's
	''' compiled assembly and gives back its result. Nothing while the engine is not running
	''' (compile pending or failed) or when the script has no such method.
	''' </summary>
	Public Function execScript(ByVal selectorId As String, ByVal ev As XEvent) As XEventResult
		Dim engine As IVsaEngine = Nothing
		If jsScriptTbl IsNot Nothing AndAlso jsScriptTbl.Contains(selectorId) Then
			engine = jsEngine
		Else
			engine = vbsEngine
		End If
		' Waits here while the compiler thread holds this engine for a pass.
		SyncLock engine
			If engine.IsRunning Then
				Dim scriptType As Type = engine.Assembly.GetType(engine.RootNamespace & "." & selectorId)
				Dim method As Reflection.MethodInfo = Nothing
				If scriptType IsNot Nothing Then
					' For event "click" the method looked up is "onclick"; the lookup is
					' public-only and case-sensitive.
					method = scriptType.GetMethod("on" & ev.selector.event)
				End If
				If method IsNot Nothing Then
					' A static handler is invoked without a target; otherwise each call gets a
					' fresh instance from the type's parameterless constructor.
					Return DirectCast(method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(scriptType)), New Object() {ev}), XEventResult)
				End If
			End If
		End SyncLock
		Return Nothing
	End Function
End Class
End Namespace
