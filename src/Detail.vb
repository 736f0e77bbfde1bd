Public NotInheritable Class Detail
End Class
