' Stand-in for the activation (licence) service that the CBox activation tool registers modules
' with. It answers every request "not activated": no module of this library passes its check here.
Namespace CBoxActivation

    Public NotInheritable Class ActivationService
        Private Sub New()
        End Sub

        ''' <summary>Whether the module registered as regAppName/regAppId is activated for the assembly. Always False.</summary>
        Public Shared Function IsActivated(regAppName As String, regAppId As String, assemblyName As String) As Boolean
            Return False
        End Function
    End Class

End Namespace
