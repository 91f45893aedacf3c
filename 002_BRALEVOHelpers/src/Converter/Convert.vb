' Copies property values from a base-type instance onto a new instance of a derived type via
' reflection. The shorter overloads only fill in defaults (public, non-public and instance flags;
' no ignored names) and forward to the four-argument overload. A property is copied only when the
' derived type has a settable, non-indexed property with the same name and type.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection

Namespace Converter
    Public NotInheritable Class Convert

        Private Sub New()
        End Sub

        Public Shared Function ToDerived(Of TBase, TDerived As {TBase, New})(t As TBase) As TDerived
            Dim defaultBindingFlags As Reflection.BindingFlags = (BindingFlags.Public Or (BindingFlags.NonPublic Or BindingFlags.Instance))
            Return ToDerived(Of TBase, TDerived)(t, defaultBindingFlags)
        End Function

        Public Shared Function ToDerived(Of TBase, TDerived As {TBase, New})(t As TBase, propertiesToIgnore As ICollection(Of String)) As TDerived
            Dim defaultBindingFlags As Reflection.BindingFlags = (BindingFlags.Public Or (BindingFlags.NonPublic Or BindingFlags.Instance))
            Return ToDerived(Of TBase, TDerived)(t, defaultBindingFlags, propertiesToIgnore)
        End Function

        Public Shared Function ToDerived(Of TBase, TDerived As {TBase, New})(t As TBase, bindingFlags As BindingFlags) As TDerived
            Return ToDerived(Of TBase, TDerived)(t, bindingFlags, Nothing)
        End Function

        Public Shared Function ToDerived(Of TBase, TDerived As {TBase, New})(t As TBase, flags As BindingFlags, propertiesToIgnore As ICollection(Of String)) As TDerived
            If t Is Nothing Then
                Throw New ArgumentNullException("t")
            End If
            ' The NonPublic bit also decides whether private getters and setters count, so passing
            ' only Public skips properties with non-public accessors.
            Dim nonPublic As Boolean = (flags And BindingFlags.NonPublic) = BindingFlags.NonPublic
            Dim derived As TDerived = Activator.CreateInstance(Of TDerived)()
            Dim source = From propBase As PropertyInfo In GetType(TBase).GetProperties(flags)
                         Where propertiesToIgnore Is Nothing OrElse Not propertiesToIgnore.Contains(propBase.Name)
                         Where propBase.GetGetMethod(nonPublic) IsNot Nothing
                         Select propBase
            For Each propBase In source
                ' The empty type array restricts the lookup to non-indexed properties, and the
                ' return type must match exactly.
                Dim propDerived As PropertyInfo = GetType(TDerived).GetProperty(propBase.Name, flags, Nothing, propBase.PropertyType, New Type(-1) {}, Nothing)
                If propDerived IsNot Nothing AndAlso propDerived.GetSetMethod(nonPublic) IsNot Nothing AndAlso propBase.GetIndexParameters().Length = 0 AndAlso propDerived.GetIndexParameters().Length = 0 Then
                    ' Whatever the getter returns is assigned directly, with no cloning here.
                    propDerived.SetValue(derived, propBase.GetValue(t, Nothing), Nothing)
                End If
            Next
            Return derived
        End Function

    End Class
End Namespace
