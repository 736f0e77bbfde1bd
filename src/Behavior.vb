Public NotInheritable Class Behavior
End Class
