' Gathers the fields of a type together with those of each of its base classes, stopping below
' Object, and returns them as one array. The type's own fields come first, then each ancestor's in
' order up the chain. A field is skipped when a field with the same declaring type and name is
' already in the list, so an inherited field reported again by a base type appears once.
Imports System
Imports System.Reflection

#Region "Code prese da:"
#Region "Nuclex.Support_v1_2_12025"
#Region "Nuclex.Support.sln"
#Region "Nuclex.Support"
#Region "Cloning"
#Region "ClonerHelpers.cs"
#Region "Remove all redundant code from Nuclex.Support.sln"
#End Region
#End Region
#End Region
#End Region
#End Region
#End Region
#End Region

Namespace Nuclex.Support.Cloning
    Friend NotInheritable Class ClonerHelpers
        Private Sub New()

        End Sub
        ''' <summary>
        ''' Example: for C inheriting B inheriting A inheriting Object, the fields of C are read
        ''' first, then B, then A; the fields declared by Object itself are never read.
        ''' </summary>
        Public Shared Function GetFieldInfosIncludingBaseClasses([type] As Type, bindingFlags As BindingFlags) As FieldInfo()
            Dim fieldInfos As FieldInfo() = [type].GetFields(bindingFlags)

            ' Types with no base type, and those deriving directly from Object, need no walk and
            ' return the first lookup unchanged.
            If [type].BaseType Is Nothing OrElse [type].BaseType = GetType(Object) Then
                Return fieldInfos
            Else
                Dim fieldInfoList As New List(Of FieldInfo)(fieldInfos)

                While [type].BaseType <> GetType(Object)
                    [type] = [type].BaseType
                    fieldInfos = [type].GetFields(bindingFlags)

                    For i As Integer = 0 To fieldInfos.Length - 1
                        Dim found As Boolean = False
                        For j As Integer = 0 To fieldInfoList.Count - 1
                            ' Comparing on both declaring type and name keeps two fields that
                            ' share a name but are declared in different classes.
                            If fieldInfoList(j).DeclaringType = fieldInfos(i).DeclaringType AndAlso fieldInfoList(j).Name = fieldInfos(i).Name Then
                                found = True
                                Exit For
                            End If
                        Next
                        If Not found Then
                            fieldInfoList.Add(fieldInfos(i))
                        End If
                    Next
                End While

                Return fieldInfoList.ToArray()
            End If
        End Function
    End Class
End Namespace
