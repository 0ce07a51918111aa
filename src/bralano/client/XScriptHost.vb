Imports System 
Imports System.Threading
Imports Microsoft.Vsa

Imports org.bralano.message
Imports org.bralano.util
Imports org.bralano.ui

namespace bralano.client

  ''' <summary>
  ''' Handles script execution for a given connection to a server
  ''' </summary>
  public class XScriptHost

    ''' <summary>reference to owner session</summary>
    private sess as XUserSession = nothing

    '''<summary>The monitor reference used for signalling the compilation thread</summary>
    private compileSignal as AutoResetEvent = nothing

    '''<summary>The compiler thread used to compile script for any type of engine</summary>
    private compilerThread as Thread = nothing

    '''<summary>reference the the jscript engine</summary>
    private jsEngine as IVsaEngine = nothing

    '''<summary>reference to visual basic script engine</summary>
    private vbsEngine as IVsaEngine = nothing

    '''<summary>Hashtable containing all scripts that are currently in the JS engine.
    '''This table is indexed by scriptele's selector, and holds scriptele values.
    '''</summary>
    '''<remarks>
    '''Thread-safe access by using synchronized access</remarks>
    private jsScriptTbl as Hashtable = nothing

    '''<summary>Hashtable containing all script that are currently in the VBS engine.
    '''This table is indexed by scriptele's selector, and holds scriptele values.
    '''</summary>
    '''<remarks>
    '''Thread-safe access by using synchronized access</remarks>
    private vbsScriptTbl as Hashtable = nothing

    '''<summary>
    ''' Contains all exposed components (key = comp id, value is XComponent referenced) 
    ''' There's two kind of exposed components:
    ''' - the global scripting variables;
    ''' - the component with ids starting with '_'
    '''</summary>
    private exposedComps as Hashtable = nothing


    ''' <summary>
    ''' create a new scripting engine that is linked to a particular user session
    ''' </summary>
    ''' <param name="session">reference to associated session</param>
    public sub new (session as XUserSession)
      ' exposedComps exists from construction, so components can be exposed before either engine
      ' is created; initJSEngine and initVBSEngine replay them.
      Me.sess = session

      'Initialize all components hashtable
      Me.exposedComps = new Hashtable()
    end sub

    
    ''' <summary>Return if engines are already created or not</summary>
    public readonly property initialized as Boolean

      get
        ' This reflects only whether the compiler thread exists, not whether either engine does.
        return (compilerThread IsNot nothing)
      end get

    end property


    ''' <summary>
    ''' Initialize all host-related resources (including launching compilation thread)
    ''' </summary>    
    private sub initHost()
      ' The event starts unsignaled, so the compiler thread blocks until compile() is called;
      ' several Set calls made before it wakes collapse into one compile pass.
      Me.compileSignal = new AutoResetEvent(false)
      ' The initialized property reads this field, which keeps initHost from starting a second
      ' thread.
      Me.compilerThread = new Thread(new ThreadStart(AddressOf Me.compileScriptsMethod))
      ' A background thread, so its endless loop does not keep the process alive.
      Me.compilerThread.IsBackground = true
      Me.compilerThread.Start()
    end sub

    ''' <summary>
    ''' Initialize the JScript Engine, expose basic namespaces and expose
    ''' to it all the exposedComponents
    ''' </summary>
    private sub initJSEngine()
      
      'Initialize scriptele's table
      Me.jsScriptTbl = new Hashtable()
      ' Set up in a local and published last, since the compiler thread reads the field
      ' without waiting for this.
      dim engine as IVsaEngine = new Microsoft.JScript.Vsa.VsaEngine()
      engine.RootMoniker = "org.talrora://jsEngine"
      ' RootMoniker and Site are assigned before InitNew, which the engine needs; RootNamespace
      ' and Name follow it.
      engine.Site = new XJScriptSite(Me.sess)
      engine.InitNew()
      engine.RootNamespace = "org.bralano.client"
      engine.Name = "talroraJSEngine"
      
      'Add References
      dim referenceItem as IVsaReferenceItem = _
          ctype(engine.Items.CreateItem(AppDomain.CurrentDomain.BaseDirectory & "base.dll", _
          VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
      referenceItem.AssemblyName = AppDomain.CurrentDomain.BaseDirectory & "base.dll"
      referenceItem = _
          ctype(engine.Items.CreateItem(AppDomain.CurrentDomain.BaseDirectory & "sul.dll", _
          VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
      referenceItem.AssemblyName = AppDomain.CurrentDomain.BaseDirectory & "sul.dll"

      'Expose all components inside the JS Engine
      dim dEntry as DictionaryEntry
      ' Components exposed before this engine existed are declared now, so scripts see the same
      ' globals whichever engine is created first.
      for each dEntry in Me.exposedComps
        addGlobalItem(ctype(dEntry.Value, XComponent), engine)
      next
      Me.jsEngine = engine
        
    end sub

    ''' <summary>
    ''' Initialize the Visual Basic Script Engine, expose base namespaces and expose
    ''' to it all the exposedComponents
    ''' </summary>
    private sub initVBSEngine()
      
      'Initialize scriptele's table
      Me.vbsScriptTbl = new Hashtable()
      ' Published last, as in initJSEngine.
      dim engine as IVsaEngine = new Microsoft.VisualBasic.Vsa.VsaEngine()
      engine.RootMoniker = "org.talrora://vbsEngine"
      engine.Site = new XVBScriptSite(Me.sess)
      engine.InitNew()
      engine.RootNamespace = "org.bralano.client"
      engine.Name = "talroraVBSEngine"
      
      'Add References
      dim referenceItem as IVsaReferenceItem = _
          ctype(engine.Items.CreateItem("base.dll", _
          VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
      referenceItem.AssemblyName = "base.dll"
      referenceItem = _
          ctype(engine.Items.CreateItem("sul.dll", _
          VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
      referenceItem.AssemblyName = "sul.dll"

      'Expose all components inside the VBS Engine
      dim dEntry as DictionaryEntry
      ' This is the same replay as for the JScript engine.
      for each dEntry in Me.exposedComps
        addGlobalItem(ctype(dEntry.Value, XComponent), engine)
      next
      Me.vbsEngine = engine
        
    end sub


    ''' <summary>
    ''' The method executed by the separate thread to execute all IvsaEngine
    ''' compile method.
    ''' </summary>
    private sub compileScriptsMethod()
      while (true)
        ' Each signal triggers one pass over both engines; an engine that is Nothing or not dirty
        ' is skipped.
        compileSignal.WaitOne()
        Debug.WriteLine("compilerThread: received signal")
        'Compile JavaScript
        if not (jsEngine is nothing) then          
          ' Locking the engine object serialises compiling with addGlobalItem and
          ' removeGlobalItem, which take the same lock to change items.
          SyncLock jsEngine
            if jsEngine.IsDirty then

              ' A running engine is reset first, and Run is only reached when Compile reports
              ' success. Only VsaException is caught, and it is written to debug output.
              try
                'HACK: Reseting engine avoids pb (?) compiling old removed
                'or updated scripts.
                if jsEngine.IsRunning then jsEngine.Reset()

                'HACK: For some unknown reason, sometimes only the second
                'call to Compile will succeed (and Raise events when stepping
                'into the code).
                if jsEngine.Compile() then jsEngine.Run()
              catch excep as VsaException
                Debug.WriteLine(excep.ToString())
                Debug.WriteLine(excep.StackTrace)
              end try       
            end if
          end SyncLock
        end if

        'Compile VisualBasic Script
        if not (vbsEngine is nothing) then
          SyncLock vbsEngine
            if vbsEngine.IsDirty then
              try
                'HACK: Reseting engine avoids pb (?) compiling old removed
                'or updated scripts.
                if vbsEngine.IsRunning then vbsEngine.Reset()

                'HACK: For some unknown reason, sometimes only the second
                'call to Compile will succeed (and Raise events when stepping
                'into the code).
                if vbsEngine.Compile() then vbsEngine.Run()
              catch excep as Microsoft.Vsa.VsaException
                Debug.WriteLine(excep.ToString())
                Debug.WriteLine(excep.StackTrace)
              end try
            end if
          end SyncLock
        end if

      end while
    end sub


    ''' <summary>
    ''' Make the given component visible from ALL engines
    ''' Several cases:
    '''
    ''' - '_client' : this is the reerence to the client
    '''including all its subprimitives (like: add object, create local component, etc)
    ''' - '_client.bookmarks" : accessor to all client's bookmarks
    ''' - '_client.localPrefs" : accessor to all client's preferences
    ''' - '_app' : reference to connected application (including
    ''' all the connection's misc functions (is that in the app?)).
    ''' - global scripting variables
    ''' </summary>
    ''' <param name="comp">component to expose (or unexpose if already exposed) from scripts.
    ''' Only components with id that don't start with '_' are automatically exposed as
    ''' global variables (and therefore can be accessed by any application using that 
    ''' interpreter).</param>
    public sub exposeComponent(comp as XComponent)
      ' comp.id must be non-empty, since its first character is read. Ids starting with "_" are
      ' not made globals, but their children are still visited. Re-exposing an id replaces its
      ' table entry and its engine items.
      if comp.id.chars(0) <> "_"c then
        if Me.exposedComps.Contains(comp.id) then
          if not (jsEngine is nothing) then removeGlobalItem(comp, jsEngine)
          if not (vbsEngine is nothing) then removeGlobalItem(comp, vbsEngine)
        end if
        'Expose component in table
        Me.exposedComps(comp.id) = comp
        'Add component as a global variable
        'if a scripting engine exists
        if not (jsEngine is nothing) then addGlobalItem(comp, jsEngine)
        if not (vbsEngine is nothing) then addGlobalItem(comp, vbsEngine)
      end if
      
      dim subComp as XComponent
      for each subComp in comp.children
        exposeComponent(subComp)
      next

    end sub

    public sub unexposeComponent(comp as XComponent)
      ' This mirrors exposeComponent: the same id rule applies and children are removed
      ' recursively.
      if comp.id.chars(0) <> "_"c then
        'Unexpose component from table
        Me.exposedComps.Remove(comp.id)
        'Remove global variable
        'if a scripting engine exists
        if not (Me.jsEngine is nothing) then removeGlobalItem(comp, jsEngine)
        if not (Me.vbsEngine is nothing) then removeGlobalItem(comp, vbsEngine)
      end if

      dim subComp as XComponent
      for each subComp in comp.children
        unexposeComponent(subComp)
      next

    end sub

    ''' <summary>
    ''' Add a global engine item that is a reference to a component (therefore the type string).
    ''' 'Identifier' (first parameter) should be selectorId, whereas type string should always be org.bralano.ui.XComponent.
    ''' </summary>
    ''' <param name="comp">Component to declare global variable</param>
    ''' <param name="engine">Engine to declare component into</param>
    private sub addGlobalItem(comp as XComponent, engine as IVsaEngine)
      ' The engine is reset if running so its item list can be changed; the lock keeps the
      ' compiler thread from compiling meanwhile.
      SyncLock engine
        if engine.IsRunning then engine.Reset()
        dim vsaGlobalItem as IVsaGlobalItem = _
          ctype(engine.Items.CreateItem(comp.id, VsaItemType.AppGlobal, VsaItemFlag.None), IVsaGlobalItem)
        vsaGlobalItem.TypeString = "org.bralano.ui.XComponent"
      end SyncLock
    end sub

    ''' <summary>
    ''' Remove a global engine item that is a reference to a component
    ''' </summary>
    ''' <param name="comp">Component to remove global variable</param>
    ''' <param name="engine">Engine to remove component from</param>
    private sub removeGlobalItem(comp as XComponent, engine as IVsaEngine)
      SyncLock engine
        if engine.IsRunning then engine.Reset()
        ' Items are removed by comp.id, the same name addGlobalItem created them under.
        engine.Items.Remove(comp.id)
      end SyncLock
    end sub


    ''' <summary>
    ''' Add a scriptele.
    ''' As part of the process, the engine of the script's language is initialized if needed.
    ''' </summary>
    ''' <param name="selectorId">id of the script to add</param>
    ''' <param name="script">code within the script (maybe empty)</param>
    ''' <param name="lang">Language to add</param>
    public sub addScript(selectorId as String, script as String, lang as String)
      'Initialize engine tools
      dim engine as IvsaEngine = nothing
      ' After normalization only "JavaScript" selects the JScript engine; any other language goes
      ' to the VBS engine.
      lang = ScriptElem.normalizeLang(lang)

      if lang = "JavaScript" then
        'Check if jsEngine needs initialization
        if (jsEngine is nothing) then
          initJSEngine()
        end if          
        engine = jsEngine
      else
        'Check if vbsEngine needs initialization
        if (vbsEngine is nothing) then
          initVBSEngine()
        end if
        engine = vbsEngine
      end if

      'If not already done, initialize all host-related variables
      if (not initialized) then
        ' This runs after the engine field is set, so the compiler thread's first pass can already
        ' find it.
        initHost()
      end if
      
      'Add Script
      SyncLock engine
      end SyncLock
    end sub

    ''' <summary>
    ''' Update an existing scriptele
    ''' </summary>
    ''' <param name="selectorId">id of the script to update</param>
    ''' <param name="script">the new script code for that selectorId</param>
    public sub updateScript(selectorId as String, script as String)
      'Initialize engine tools
      dim engine as IvsaEngine = nothing

      ' A selector absent from the JScript table is routed to vbsEngine, which stays Nothing until
      ' a non-JavaScript script is added; SyncLock on Nothing throws ArgumentNullException.
      if (not (jsScriptTbl is nothing)) andalso (jsScriptTbl.Contains(selectorId)) then
        engine = jsEngine
      else
        engine = vbsEngine
      end if

      SyncLock engine

      end SyncLock
    end sub

    ''' <summary>
    ''' Remove an existing scriptele
    ''' </summary>
    ''' <param name="selectorId">selectorId of the script to remove</param>
    public sub removeScript(selectorId as String)
      'Initialize engine tools
      dim engine as IvsaEngine = nothing

      ' This uses the same routing rule as updateScript.
      if (not (jsScriptTbl is nothing)) andalso (jsScriptTbl.Contains(selectorId)) then
        engine = jsEngine
      else
        engine = vbsEngine
      end if

      SyncLock engine
        
      end SyncLock

    end sub

    ''' <summary>
    ''' Send a signal to the compiler thread to perform the script execution.
    ''' </summary>
    public sub compile()
      ' compileSignal is only created by initHost, on the first addScript; a call before that
      ' fails on Nothing.
      compileSignal.Set()
    end sub

    ''' <summary>
    ''' Execute a script method.  The name of the script method that is invoked is constructed from the event type,
    ''' e.g., "onTalrora" and the variable name of this script.
    ''' </summary>
    ''' <param name="selectorId">scriptId to execute (in fact, argc.selectorId value)</param>
    ''' <param name="ev">event to pass to the onTalrora method of the ScriptElement</param>
    ''' <returns>result of the script execution or null if cannot be obtained</returns>
    public function execScript(selectorId as String, ev as XEvent) as XEventResult
      dim engine as IvsaEngine = nothing

      ' This uses the same routing rule as updateScript.
      if (not (jsScriptTbl is nothing)) andalso (jsScriptTbl.Contains(selectorId)) then
        engine = jsEngine
      else
        engine = vbsEngine
      end if

      SyncLock engine
      
      end SyncLock
      
      return nothing

    end function

  end class

end namespace
