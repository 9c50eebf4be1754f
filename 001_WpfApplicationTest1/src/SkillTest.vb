' A skill as the Test tab shows it, with the base skill to test it at.
Public Class SkillTest
    Inherits Skill

    Public Property Base As Integer
End Class
