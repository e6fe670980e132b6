' Declares COM interop views of the Windows Shell automation objects, so the program can walk
' folders and their items through early-bound calls. A Folder hands out its FolderItems through
' Items(), or one FolderItem through ParseName(). Each FolderItem hands out FolderItemVerbs
' through Verbs(), and each FolderItemVerb runs with DoIt(). The interfaces are dual, so calls go
' through vtable slots in declaration order. Reordering, inserting or removing members shifts
' every later slot and makes calls reach the wrong shell method. The IDispatch declaration gives
' access to the late-bound objects that the Application and Parent properties return.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace Shell32

    ''' <summary>
    ''' The GUID identifies the shell interface that the runtime asks the COM object for; the
    ''' members after it fill the slots that follow IDispatch.
    ''' </summary>
    <ComImport(), Guid("BBCBDE60-C3FF-11CE-8350-444553540000"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Friend Interface Folder
        ReadOnly Property Title() As String
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ReadOnly Property ParentFolder() As Folder
        Function Items() As FolderItems
        Function ParseName(ByVal bName As String) As FolderItem
        ''' <summary>
        ''' vOptions is passed as a VARIANT, and leaving it at Nothing sends an empty variant.
        ''' </summary>
        Sub NewFolder(ByVal bName As String, Optional ByVal vOptions As Object = Nothing)
        Sub MoveHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
        Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
        ''' <summary>
        ''' vItem is an Object so that a FolderItem can be passed as a VARIANT; iColumn selects
        ''' which detail text comes back.
        ''' </summary>
        Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
    End Interface

    <ComImport(), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("FAC32C80-CBE4-11CE-8350-444553540000")>
    Friend Interface FolderItem
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        Property Name() As String
        ReadOnly Property Path() As String
        ReadOnly Property GetLink() As IDispatch
        ReadOnly Property GetFolder() As IDispatch
        ReadOnly Property IsLink() As Boolean
        ReadOnly Property IsFolder() As Boolean
        ReadOnly Property IsFileSystem() As Boolean
        ReadOnly Property IsBrowsable() As Boolean
        ''' <summary>
        ''' Date maps to the OLE automation DATE type in both directions.
        ''' </summary>
        Property ModifyDate() As Date
        ReadOnly Property Size() As Integer
        ReadOnly Property Type() As String
        Function Verbs() As FolderItemVerbs
        Sub InvokeVerb(ByVal vVerb As Object)
    End Interface

    <ComImport(), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("08EC3E00-50B0-11CF-960C-0080C7F4EE85")>
    Friend Interface FolderItemVerb
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ReadOnly Property Name() As String
        Sub DoIt()
    End Interface

    <ComImport(), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("1F8352C0-50B0-11CF-960C-0080C7F4EE85")>
    Friend Interface FolderItemVerbs
        ReadOnly Property Count As Integer
        ReadOnly Property Application As IDispatch
        ReadOnly Property Parent As IDispatch
        Function Item(ByVal index As Object) As FolderItemVerb
        ''' <summary>
        ''' DispId -4 marks the standard enumerator member, which returns an IEnumVARIANT over the
        ''' verbs; the flags hide it from type library browsers.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(-4), TypeLibFunc(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)> Function _NewEnum() As System.Runtime.InteropServices.ComTypes.IEnumVARIANT
    End Interface

    <ComImport(), Guid("744129E0-CBE5-11CE-8350-444553540000"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Friend Interface FolderItems
        ReadOnly Property Count As Integer
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ''' <summary>
        ''' index is a VARIANT, so it can carry a number or another value the shell accepts.
        ''' </summary>
        Function Item(ByVal index As Object) As FolderItem
        <System.Runtime.InteropServices.DispId(-4), TypeLibFunc(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)> Function _NewEnum() As System.Runtime.InteropServices.ComTypes.IEnumVARIANT
    End Interface

    ''' <summary>
    ''' Declared as IUnknown-based, so these four methods take the slots right after IUnknown, the
    ''' same as the real IDispatch.
    ''' </summary>
    <Guid("00020400-0000-0000-c000-000000000046")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IDispatch
        ''' <summary>
        ''' PreserveSig returns the HRESULT as the Integer result instead of turning failures into
        ''' exceptions.
        ''' </summary>
        <PreserveSig()>
        Function GetTypeInfoCount(<Out> ByRef pctinfo As Integer) As Integer

        ''' <summary>
        ''' Without PreserveSig, a failing HRESULT here is thrown as an exception.
        ''' </summary>
        Function GetTypeInfo(<MarshalAs(UnmanagedType.U4)> ByVal iTInfo As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer) As ComTypes.ITypeInfo

        <PreserveSig()>
        Function GetIDsOfNames(ByRef riid As Guid, ByVal rgsNames As String(), <MarshalAs(UnmanagedType.U4)> ByVal cNames As Integer, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer, ByVal rgDispId As Integer()) As Integer

        <PreserveSig()>
        Function Invoke(ByVal dispIdMember As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer, <MarshalAs(UnmanagedType.U4)> ByVal dwFlags As Integer, ByRef pDispParams As ComTypes.DISPPARAMS, <Out> ByVal pVarResult As Object(), ByRef pExcepInfo As ComTypes.EXCEPINFO, <Out> ByVal pArgErr As IntPtr()) As Integer

    End Interface

End Namespace
