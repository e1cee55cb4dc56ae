''' <summary>
''' The licence check. The program runs as the free edition until a product key is activated; no
''' key exists for this build, so every activation attempt is refused and IsFreeEdition stays True,
''' with all of the free edition's restrictions.
''' </summary>
Public Class Activation

    Public Shared ReadOnly Property IsFreeEdition As Boolean = True

    ''' <summary>
    ''' Tries to activate the Standard Edition with a product key. The activation is refused, so
    ''' this returns False and the edition does not change.
    ''' </summary>
    Public Shared Function Activate(ProductKey As String) As Boolean
        Return False
    End Function

End Class
