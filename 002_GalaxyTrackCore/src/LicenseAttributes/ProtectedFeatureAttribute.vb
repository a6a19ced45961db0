' Defines an attribute that can be placed on assemblies, types, members, parameters and delegates,
' several times on the same target, carrying four settings through get/set method pairs. The three
' Boolean settings default to True and the message defaults to an empty string. An attribute
' applied with no settings therefore starts enabled, verbose and persistent with no message. The
' class only stores these values and never reads them itself.
Imports System.Runtime.InteropServices

Namespace LicenseAttributes
    ''' <summary>
    ''' AllowMultiple lets one target carry several instances. Inherited:=False keeps derived types
    ''' and overriding members from picking them up through reflection.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly Or _
                 AttributeTargets.Class Or _
              AttributeTargets.Struct Or _
              AttributeTargets.Enum Or _
              AttributeTargets.Method Or _
              AttributeTargets.Property Or _
              AttributeTargets.Field Or _
              AttributeTargets.Event Or _
              AttributeTargets.Interface Or _
              AttributeTargets.Parameter Or _
              AttributeTargets.Delegate, AllowMultiple:=True, Inherited:=False), _
     ComVisible(True)> _
Friend NotInheritable Class ProtectedFeatureAttribute
        Inherits System.Attribute

        Private _enabled As Boolean = True
        Public Function GetEnabled() As Boolean
            Return _enabled
        End Function
        Public Sub SetEnabled(ByVal value As Boolean)
            _enabled = value
        End Sub

        Private _verbose As Boolean = True
        Public Function GetVerbose() As Boolean
            Return _verbose
        End Function
        Public Sub SetVerbose(ByVal value As Boolean)
            _verbose = value
        End Sub

        Private _persistent As Boolean = True
        Public Function GetPersistent() As Boolean
            Return _persistent
        End Function
        Public Sub SetPersistent(ByVal value As Boolean)
            _persistent = value
        End Sub

        Private _message As String = ""
        Public Function GetMessage() As String
            Return _message
        End Function
        Public Sub SetMessage(ByVal value As String)
            _message = value
        End Sub
End Class

End Namespace
