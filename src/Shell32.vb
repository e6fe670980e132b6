' Declares early-bound COM interop interfaces for the Windows Shell automation objects, nested in
' a class that cannot be instantiated. IShellDispatch is the type the Shell.Application object is
' cast to, and its NameSpace method returns a Shell folder for a path. ShellFolder describes
' folder members by DispId, so calls on it are dispatched by number rather than by vtable slot.
Imports System.Runtime.InteropServices
Friend Class Shell32ZipOnly
   ''' <summary>
   ''' Private so the class only serves as a container for the nested interface declarations.
   ''' </summary>
   Private Sub New()
   End Sub

   ''' <summary>
   ''' The GUID and attributes must match the Shell's COM interface. As a dual interface called
   ''' through its vtable, members must stay in this order: Application and Parent keep NameSpace in
   ''' the third slot after the IDispatch methods.
   ''' </summary>
   <Global.System.Runtime.InteropServices.ComImportAttribute(), Global.System.Runtime.InteropServices.GuidAttribute("D8F015C0-C278-11CE-A49E-444553540000"), Global.System.Runtime.InteropServices.TypeLibTypeAttribute(Global.System.Runtime.InteropServices.TypeLibTypeFlags.FOleAutomation), Global.System.Runtime.InteropServices.InterfaceTypeAttribute(Global.System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
   Friend Interface IShellDispatch
      ReadOnly Property Application() As Object
      ReadOnly Property Parent() As Object
      Function [NameSpace](ByVal vDir As Object) As Shell32.Folder
   End Interface

   ''' <summary>
   ''' Declared IDispatch-only, so each member is invoked through IDispatch by its DispId; the
   ''' DispIds must match the Shell's, while declaration order does not matter here.
   ''' </summary>
   <Global.System.Runtime.InteropServices.ComImportAttribute(), Global.System.Runtime.InteropServices.GuidAttribute("BBCBDE60-C3FF-11CE-8350-444553540000"), Global.System.Runtime.InteropServices.TypeLibTypeAttribute(Global.System.Runtime.InteropServices.TypeLibTypeFlags.FDual Or Global.System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable), Global.System.Runtime.InteropServices.InterfaceTypeAttribute(Global.System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)> _
   Friend Interface ShellFolder
      <Global.System.Runtime.InteropServices.DispIdAttribute(1610743809)> ReadOnly Property Application() As Object
      <Global.System.Runtime.InteropServices.DispIdAttribute(1610743810)> ReadOnly Property Parent() As Object
      <Global.System.Runtime.InteropServices.DispIdAttribute(1610743811)> ReadOnly Property ParentFolder() As ShellFolder
      ''' <summary>
      ''' DispId 0 makes Title the default member of the folder object.
      ''' </summary>
      <Global.System.Runtime.InteropServices.DispIdAttribute(0)> ReadOnly Property Title() As String
      ''' <summary>
      ''' vOptions may be left out, in which case Nothing is passed.
      ''' </summary>
      <Global.System.Runtime.InteropServices.DispIdAttribute(1610743816)> Sub CopyHere(<[In]()> ByVal vItem As Object, <[In]()> Optional ByVal vOptions As Object = Nothing)
      <Global.System.Runtime.InteropServices.DispIdAttribute(1610743817)> Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
      <Global.System.Runtime.InteropServices.DispIdAttribute(1610743815)> Sub MoveHere(ByVal vItem As Object, ByVal vOptions As Object)
      <Global.System.Runtime.InteropServices.DispIdAttribute(1610743814)> Sub NewFolder(ByVal bName As String, ByVal vOptions As Object)
      <Global.System.Runtime.InteropServices.DispIdAttribute(1610743812)> Function Items() As Object
   End Interface
End Class
