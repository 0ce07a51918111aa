' STAND-IN: a plain replacement for Microsoft.Vsa and the JScript and Visual Basic script engines,
' which neither the net48 reference assemblies nor Mono provide. It keeps the engine's items and
' state, and binds the global items through the site on Run. It compiles and runs no script.
Imports System.Collections

Namespace Microsoft.Vsa
    Public Enum VsaItemType
        Reference
        AppGlobal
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

    Public Interface IVsaItems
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
        Sub InitNew()
        Function Compile() As Boolean
        Sub Run()
        Sub Reset()
    End Interface

    ''' <summary>
    ''' One item of an engine; it serves as reference item and as global item.
    ''' </summary>
    Public Class VsaItem
        Implements IVsaReferenceItem, IVsaGlobalItem

        Private mName As String
        Private mType As VsaItemType

        Public Sub New(ByVal name As String, ByVal itemType As VsaItemType)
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
            Dim item As New VsaItem(name, itemType)
            table(name) = item
            engine.mIsDirty = True
            Return item
        End Function

        Public Sub Remove(ByVal name As String) Implements IVsaItems.Remove
            If Not table.Contains(name) Then
                Throw New VsaException("No such item: " & name)
            End If
            table.Remove(name)
            engine.mIsDirty = True
        End Sub
    End Class

    ''' <summary>
    ''' The state both engines share: Compile clears IsDirty, Run asks the site for each global
    ''' item's instance and sets IsRunning, Reset clears it and the bound instances.
    ''' </summary>
    Public MustInherit Class VsaEngineBase
        Implements IVsaEngine

        Private mItems As VsaItems
        Friend mIsDirty As Boolean
        Private mIsRunning As Boolean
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
            mIsDirty = False
            Return True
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
    Public Class VsaEngine
        Inherits Microsoft.Vsa.VsaEngineBase
    End Class
End Namespace

Namespace Microsoft.VisualBasic.Vsa
    Public Class VsaEngine
        Inherits Microsoft.Vsa.VsaEngineBase
    End Class
End Namespace
