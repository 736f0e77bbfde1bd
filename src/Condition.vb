Public NotInheritable Class Condition
End Class
