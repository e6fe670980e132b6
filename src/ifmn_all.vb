''' <summary>
''' Implementers route errors through WriteError and release their resources in CleanUp.
''' </summary>
Friend Interface IMN_ALL
    Inherits IDisposable

    ReadOnly Property Is_Disposed() As Boolean
    ReadOnly Property Class_Name() As String
    Sub CleanUp()
    Sub WriteError(ByVal Caller As String, ByVal e As Exception)

End Interface

Friend Interface IMN_ParentForm
    Inherits IMN_ALL

    ''' <summary>
    ''' This receives a child's formatted message together with the original exception.
    ''' </summary>
    Sub WriteErrorM(ByVal Meldung As String, ByRef e As Exception)

End Interface

''' <summary>
''' A class of the main form: it reports through the parent that Set_My_Parent hands it.
''' </summary>
Friend Interface IMN_Class
    Inherits IMN_ALL

    WriteOnly Property Set_My_Parent() As frmReflectometer

End Interface

''' <summary>
''' A form beside the main form.
''' </summary>
Friend Interface IMN_Form
    Inherits IMN_ALL

End Interface

Friend Interface IMN_DataClass
    Inherits IDisposable
    Sub CleanUp()
End Interface
