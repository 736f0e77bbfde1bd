Public NotInheritable Class Effect
End Class
