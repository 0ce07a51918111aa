' STAND-IN: a plain replacement for Microsoft.Vsa and the JScript and Visual Basic script engines,
' which neither the net48 reference assemblies nor Mono provide. It keeps the engine's items and
' state, and binds the global items through the site on Run. The Visual Basic engine compiles its
' code items with Microsoft.CodeAnalysis.VisualBasic into an in-memory assembly; the JScript engine
' compiles nothing, since no served package compiles JScript .NET.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace Microsoft.Vsa
    Public Enum VsaItemType
        Reference
        AppGlobal
        Code
    End Enum

    Public Enum VsaItemFlag
        None
    End Enum

    Public Class VsaException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Interface IVsaError
    End Interface

    ''' <summary>
    ''' A compile error; ToString gives the compiler's message.
    ''' </summary>
    Public Class VsaError
        Implements IVsaError

        Private message As String

        Public Sub New(ByVal message As String)
            Me.message = message
        End Sub

        Public Overrides Function ToString() As String
            Return message
        End Function
    End Class

    Public Interface IVsaSite
        Sub GetCompiledState(ByRef pe() As Byte, ByRef debugInfo() As Byte)
        Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object
        Function GetGlobalInstance(ByVal name As String) As Object
        Sub Notify(ByVal notify As String, ByVal info As Object)
        Function OnCompilerError(ByVal [error] As IVsaError) As Boolean
    End Interface

    Public Interface IVsaItem
        ReadOnly Property Name() As String
        ReadOnly Property ItemType() As VsaItemType
    End Interface

    Public Interface IVsaReferenceItem
        Inherits IVsaItem
        Property AssemblyName() As String
    End Interface

    Public Interface IVsaGlobalItem
        Inherits IVsaItem
        Property TypeString() As String
    End Interface

    Public Interface IVsaCodeItem
        Inherits IVsaItem
        Property SourceText() As String
    End Interface

    Public Interface IVsaItems
        Default ReadOnly Property Item(ByVal name As String) As IVsaItem
        Function CreateItem(ByVal name As String, ByVal itemType As VsaItemType, ByVal itemFlag As VsaItemFlag) As IVsaItem
        Sub Remove(ByVal name As String)
    End Interface

    Public Interface IVsaEngine
        Property RootMoniker() As String
        Property Site() As IVsaSite
        Property RootNamespace() As String
        Property Name() As String
        ReadOnly Property Items() As IVsaItems
        ReadOnly Property IsDirty() As Boolean
        ReadOnly Property IsRunning() As Boolean
        ReadOnly Property Assembly() As Assembly
        Sub InitNew()
        Function Compile() As Boolean
        Sub Run()
        Sub Reset()
    End Interface

    ''' <summary>
    ''' One item of an engine; it serves as reference, global and code item. Setting the source
    ''' text makes the engine dirty.
    ''' </summary>
    Public Class VsaItem
        Implements IVsaReferenceItem, IVsaGlobalItem, IVsaCodeItem

        Private engine As VsaEngineBase
        Private mName As String
        Private mType As VsaItemType
        Private mSourceText As String

        Public Sub New(ByVal engine As VsaEngineBase, ByVal name As String, ByVal itemType As VsaItemType)
            Me.engine = engine
            mName = name
            mType = itemType
        End Sub

        Public ReadOnly Property Name() As String Implements IVsaItem.Name
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property ItemType() As VsaItemType Implements IVsaItem.ItemType
            Get
                Return mType
            End Get
        End Property

        Public Property AssemblyName() As String Implements IVsaReferenceItem.AssemblyName
        Public Property TypeString() As String Implements IVsaGlobalItem.TypeString

        Public Property SourceText() As String Implements IVsaCodeItem.SourceText
            Get
                Return mSourceText
            End Get
            Set(ByVal value As String)
                mSourceText = value
                engine.mIsDirty = True
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The engine's items by name. Adding or removing one makes the engine dirty.
    ''' </summary>
    Public Class VsaItems
        Implements IVsaItems

        Private engine As VsaEngineBase
        Friend table As New Hashtable()

        Public Sub New(ByVal engine As VsaEngineBase)
            Me.engine = engine
        End Sub

        Public Function CreateItem(ByVal name As String, ByVal itemType As VsaItemType, ByVal itemFlag As VsaItemFlag) As IVsaItem Implements IVsaItems.CreateItem
            If table.Contains(name) Then
                Throw New VsaException("Item already exists: " & name)
            End If
            Dim item As New VsaItem(engine, name, itemType)
            table(name) = item
            engine.mIsDirty = True
            Return item
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As IVsaItem Implements IVsaItems.Item
            Get
                If Not table.Contains(name) Then
                    Throw New VsaException("No such item: " & name)
                End If
                Return DirectCast(table(name), IVsaItem)
            End Get
        End Property

        Public Sub Remove(ByVal name As String) Implements IVsaItems.Remove
            If Not table.Contains(name) Then
                Throw New VsaException("No such item: " & name)
            End If
            table.Remove(name)
            engine.mIsDirty = True
        End Sub
    End Class

    ''' <summary>
    ''' The state both engines share: Compile clears IsDirty and gives whether compileItems made an
    ''' assembly, Run asks the site for each global item's instance and sets IsRunning, Reset
    ''' clears it and the bound instances.
    ''' </summary>
    Public MustInherit Class VsaEngineBase
        Implements IVsaEngine

        Friend mItems As VsaItems
        Friend mIsDirty As Boolean
        Private mIsRunning As Boolean
        Private mAssembly As Assembly
        Public ReadOnly globals As New Hashtable()

        Public Property RootMoniker() As String Implements IVsaEngine.RootMoniker
        Public Property Site() As IVsaSite Implements IVsaEngine.Site
        Public Property RootNamespace() As String Implements IVsaEngine.RootNamespace
        Public Property Name() As String Implements IVsaEngine.Name

        Public ReadOnly Property Items() As IVsaItems Implements IVsaEngine.Items
            Get
                Return mItems
            End Get
        End Property

        Public ReadOnly Property IsDirty() As Boolean Implements IVsaEngine.IsDirty
            Get
                Return mIsDirty
            End Get
        End Property

        Public ReadOnly Property IsRunning() As Boolean Implements IVsaEngine.IsRunning
            Get
                Return mIsRunning
            End Get
        End Property

        Public ReadOnly Property Assembly() As Assembly Implements IVsaEngine.Assembly
            Get
                Return mAssembly
            End Get
        End Property

        Public Sub InitNew() Implements IVsaEngine.InitNew
            If Site Is Nothing Then
                Throw New VsaException("The site must be set before InitNew.")
            End If
            mItems = New VsaItems(Me)
            mIsDirty = False
            mIsRunning = False
        End Sub

        Public Function Compile() As Boolean Implements IVsaEngine.Compile
            If mIsRunning Then
                Throw New VsaException("The engine is running.")
            End If
            mAssembly = compileItems()
            mIsDirty = False
            Return mAssembly IsNot Nothing
        End Function

        ''' <summary>
        ''' The code items compiled into one assembly, or Nothing when they do not compile.
        ''' </summary>
        Protected Overridable Function compileItems() As Assembly
            Return Nothing
        End Function

        Public Sub Run() Implements IVsaEngine.Run
            If mIsDirty Then
                Throw New VsaException("The engine must be compiled before Run.")
            End If
            For Each item As VsaItem In mItems.table.Values
                If item.ItemType = VsaItemType.AppGlobal Then
                    globals(item.Name) = Site.GetGlobalInstance(item.Name)
                End If
            Next
            mIsRunning = True
        End Sub

        Public Sub Reset() Implements IVsaEngine.Reset
            globals.Clear()
            mIsRunning = False
        End Sub
    End Class
End Namespace

Namespace Microsoft.JScript.Vsa
    ''' <summary>
    ''' Compiles nothing: Compile gives False, so a JScript selector runs nothing.
    ''' </summary>
    Public Class VsaEngine
        Inherits Microsoft.Vsa.VsaEngineBase
    End Class
End Namespace

Namespace Microsoft.VisualBasic.Vsa
    Public Class VsaEngine
        Inherits Microsoft.Vsa.VsaEngineBase

        ''' <summary>
        ''' Compiles the code items, under the engine's root namespace, against the reference
        ''' items whose files exist and the assemblies loaded in the process. Each error goes to
        ''' the site until it answers False.
        ''' </summary>
        Protected Overrides Function compileItems() As Assembly
            Dim trees As New List(Of SyntaxTree)()
            Dim refs As New List(Of MetadataReference)()
            For Each item As Microsoft.Vsa.VsaItem In mItems.table.Values
                If item.ItemType = Microsoft.Vsa.VsaItemType.Code Then
                    trees.Add(VisualBasicSyntaxTree.ParseText(If(item.SourceText, ""), path:=item.Name))
                ElseIf item.ItemType = Microsoft.Vsa.VsaItemType.Reference AndAlso File.Exists(item.AssemblyName) Then
                    refs.Add(MetadataReference.CreateFromFile(item.AssemblyName))
                End If
            Next
            For Each loaded As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If Not loaded.IsDynamic AndAlso loaded.Location <> "" Then
                    refs.Add(MetadataReference.CreateFromFile(loaded.Location))
                End If
            Next
            Dim options As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, rootNamespace:=RootNamespace)
            Dim pe As New MemoryStream()
            Dim result As Emit.EmitResult = VisualBasicCompilation.Create(Name, trees, refs, options).Emit(pe)
            For Each d As Diagnostic In result.Diagnostics
                If d.Severity = DiagnosticSeverity.Error AndAlso Not Site.OnCompilerError(New Microsoft.Vsa.VsaError(d.ToString())) Then
                    Exit For
                End If
            Next
            If Not result.Success Then
                Return Nothing
            End If
            Return Assembly.Load(pe.ToArray())
        End Function
    End Class
End Namespace
