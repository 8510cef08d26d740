' Describes one source view in a query builder and how it joins to another view. JoinToViewID
' refers to another row of the same view table, and JoinToDBObject holds that view once loaded.
' ToString shows the alias. Clone copies the view together with a deep copy of its join target.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums


<cls_Sync.Table("MELNEREX_Builder_View", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_MELNEREX_Builder_View
    Inherits cls_Sync
    Implements ICloneable

    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=True)> Public Name As String = ""

    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Builder", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Builder")> Public MELNEREXBuilderID As Long
    <cls_Sync.Field(Sync:=True)> Public ViewAlias As String = ""
    <cls_Sync.Field(Sync:=True)> Public ViewOrder As Integer
    <cls_Sync.Field(Sync:=True)> Public JoinType As eJoinType

    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Builder_View", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Builder_View")> Public JoinToViewID As Long
    <cls_Sync.Field(Sync:=True)> Public JoinToField As String = ""
    <cls_Sync.Field(Sync:=True)> Public JoinFromField As String = ""

    <cls_Sync.Field(Sync:=False)> Public JoinToDBObject As cls_MELNEREX_Builder_View


    Public Overrides Function ToString() As String
        Return ViewAlias
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim newObj As cls_MELNEREX_Builder_View

        newObj = DirectCast(Me.MemberwiseClone(), cls_MELNEREX_Builder_View)
        ' Cloning recurses along the JoinToDBObject chain, so each view that the chain reaches is
        ' copied, not shared.
        If Me.JoinToDBObject IsNot Nothing Then newObj.JoinToDBObject = DirectCast(Me.JoinToDBObject.Clone, cls_MELNEREX_Builder_View)
        Return newObj
    End Function
End Class
