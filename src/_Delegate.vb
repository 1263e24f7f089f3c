''' <summary>
''' Has no members; _SearchCriteria lets an argument of this type match delegate parameters only.
''' </summary>
Friend Class _Delegate
End Class
