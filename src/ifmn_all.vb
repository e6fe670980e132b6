''' <summary>
''' Implementers route errors through WriteError and release their resources in CleanUp.
''' </summary>
Friend Interface IMN_ALL
    Inherits IDisposable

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

Friend Interface IMN_DataClass
    Inherits IDisposable
    Sub CleanUp()
End Interface
