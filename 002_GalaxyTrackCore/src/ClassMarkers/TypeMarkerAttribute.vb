' Defines a single-use, non-inherited marker attribute for classes and structures.
Namespace ClassMarkers

<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct, AllowMultiple:=False, Inherited:=False)> _
Friend NotInheritable Class TypeMarkerAttribute
    Inherits System.Attribute

End Class
End Namespace
