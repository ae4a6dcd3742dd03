''' <summary>
''' A TableLayoutPanel subclass that declares no members of its own.
''' </summary>
Friend NotInheritable Class TablePanel
    Inherits TableLayoutPanel
End Class
