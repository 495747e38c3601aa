' Links one note to one job role by their IDs, recording that role's permission level for the
' note.
Imports System.Data.Entity


Public Class NoteRolePermission

  Public Property NoteRolePermissionID As Integer
  Public Property NoteID As Integer
  Public Property JobRoleID As Integer
  Public Property Permission As NoteRolePermissions
  Public Overridable Property Note As Note
  Public Overridable Property JobRole As JobRole

  ''' <summary>
  ''' Values are implicitly 0, 1 and 2, so an unset Permission defaults to Hidden.
  ''' </summary>
  Public Enum NoteRolePermissions
    Hidden
    View
    Create
  End Enum

End Class
