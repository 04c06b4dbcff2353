' Stand-in for ApFramework9 (outside library of the same family) as the MODFLOW export tools call
' it besides the common members: the other spellings of a field's must-exist level.
Namespace ApFramework9

    ''' <summary>Must-exist levels as the multiplier-file tool spells them.</summary>
    Public Enum enumApFieldMustExist
        apFmeDefault = 0
        apFmeRequired = 1
    End Enum

    ''' <summary>Must-exist levels as the zone-file tool spells them.</summary>
    Public Enum FieldTagExistsEnum
        MustExist = 1
        MustExistError = 1
    End Enum

    ''' <summary>Must-exist levels as the EVT parameter tool spells them.</summary>
    Public Enum esriApMustExistType
        esriApMustExistYes = 1
        esriApMustExistEither = 3
    End Enum

    ''' <summary>Must-exist levels as the LPF parameter tool spells them.</summary>
    Public Enum EnumApFields
        minYes = 1
        minYesOrNull = 3
    End Enum

End Namespace
