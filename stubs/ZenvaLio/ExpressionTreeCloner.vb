' Stand-in for the cloner of the Nuclex.Support library, which no registry serves: only the member
' that modMiscellaneous._Clone calls. The deep copy is handed on to the DeepCloner package.
Namespace Nuclex.Support.Cloning
    Public NotInheritable Class ExpressionTreeCloner
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Copies every field, public and private, of the object and of the objects it refers to.
        ''' </summary>
        Public Shared Function DeepFieldClone(Of T)(ByVal objectToClone As T) As T
            Return Force.DeepCloner.DeepClonerExtensions.DeepClone(objectToClone)
        End Function
    End Class
End Namespace
