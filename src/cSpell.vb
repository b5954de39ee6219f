''' <summary>
''' Field-only record of one spell's type, position, heading, owner, speed, damage and frame.
''' </summary>
Public Class cSpell

    Public SpellType As cSprManager.E_SpriteType

    Public XPos As Integer
    Public ZPos As Integer

    Public Direction As cSprManager.E_Direction

    Public Owner As cSprManager.E_Tribe
    Public RelativeSpeed As Single
    Public BaseDmg As Single
    Public CurrentFrame As Integer

End Class
