Namespace Common

    ' Which records a listing asks for, by their Approved bit; All goes to the database as NULL
    Public Enum eApproveNeeds
        All = -1
        Unapproved = 0
        Approved = 1
    End Enum

    ' How a search value is matched against a field: within the field's node, or as its whole value
    Public Enum ValueMasks
        FieldName = 1
        FieldValue = 2
    End Enum

End Namespace
