''' <summary>
''' Describes a user class whose permission is a BigInteger with read-only high and low ULong
''' properties, plus Long plugin permissions keyed by Guid.
''' </summary>
Public Interface IManagedUserClass
    Inherits IManagedPersistable, IManagedObject


    Property UserClassID As Integer
    Property UserClassName As String

    Property UserClassPermission As Numerics.BigInteger
    Property UserClassPluginPermission As Dictionary(Of Guid, Long)

    ReadOnly Property UserClassPermissionHigh As ULong
    ReadOnly Property UserClassPermissionLow As ULong


End Interface
