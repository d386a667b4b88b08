' Enums the code-behind names: user types as stored in tbl_VERSUsers.UserType, and the
' reporting tool chosen by the ReportingTool setting.
Public Enum UserType
    Admin = 1
    SuperUser = 2
End Enum

Public Enum ReportingTool
    SRS = 1
End Enum
