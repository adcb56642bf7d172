' Holds the feature lines of one PRO parent: it loads them with LINQ to SQL, filtered on the
' parent's DTB, SITE and PropertyId, and it saves them over an open SqlConnection. Update handles
' deleted lines first, then inserts or updates each current line. Before a new line is inserted,
' it gets an AutoId hashed from its PropertyId, FeatureId and FeatureType, checked against stored
' rows. The parent is set by the factory methods and is read during both Fetch and AddNewCore.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data

Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.BO.ContextManagerData
Namespace RE
    <Serializable()> _
    Public Class PRFs
        Inherits BusinessListBase(Of PRFs, PRF)

#Region "Internal and base modifications"
        Friend _parent As PRO = Nothing
        ''' <summary>
        ''' With a parent, a bound grid's new row starts with an empty FeatureId and the parent's
        ''' PropertyId; without one the base behaviour applies.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            If _parent IsNot Nothing Then
                Dim LA As PRF = PRF.NewPRF(String.Empty)
                LA._propertyId = _parent.PropertyId
                AddNewLine(LA)
                Return LA
            Else
                Return MyBase.AddNewCore
            End If
        End Function
        Friend Sub AddNewLine(ByVal _line As PRF)
            ' Nothing is ignored rather than added as an empty slot.
            If _line Is Nothing Then Return
            Add(_line)
        End Sub
#End Region

#Region " Factory Methods "

        Friend Shared Function NewPRFs(ByVal parent As PRO) As PRFs
            Return New PRFs(parent)
        End Function
        Friend Shared Function GetPRFs(ByVal ctx As ContextManager(Of REDataContext), ByVal parent As PRO) As PRFs
            Return New PRFs(ctx, parent)
        End Function

        Private Sub New(ByVal parent As PRO)
            ' Require use of factory methods
            _parent = parent
            MarkAsChild()
        End Sub

        Private Sub New(ByVal ctx As ContextManager(Of REDataContext), ByVal parent As PRO)
            ' Require use of factory methods
            _parent = parent
            MarkAsChild()
            Fetch(ctx)
        End Sub

        Private Sub Fetch(ByVal ctx As ContextManager(Of REDataContext))
            ' List change events are off while loading so binding sees one refresh, not one per
            ' row; they are turned back on at the end.
            RaiseListChangedEvents = False

            Dim BK = From _PRO In ctx.DataContext.velvatix_REM_PROPERTY_FEATUREs
                      Where _PRO.DTB = _parent.DTB AndAlso _PRO.SITE = _parent.SITE AndAlso _
                      _PRO.PROPERTY_ID = _parent.PropertyId

            For Each lDbDetl As velvatix_REM_PROPERTY_FEATURE In BK
                ' Each row is loaded with validation on, so broken rules show right after loading.
                Dim line As PRF = PRF.GetPRF(lDbDetl)
                Add(line)
            Next

            RaiseListChangedEvents = True
        End Sub


        Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As PRO)
            RaiseListChangedEvents = False

            ' delete records
            For Each item As PRF In DeletedList
                item.DeleteSelf(cn)
            Next
            DeletedList.Clear()

            ' add/update any current child objects
            For Each item As PRF In Me
                ' Every line takes the parent's current PropertyId, even if it changed after
                ' loading.
                item._propertyId = parent.PropertyId
                If item.IsNew Then
                    ' The key hashes text like "P100.GAR.<type>", where the enum is written as its
                    ' name, or as its number if it has no named member.
                    item._autoId = String.Format("{0}.{1}.{2}", item.PropertyId, item.FeatureId, item.FeatureType).GetHashCode
                    ' A stored row of this same feature keeps its key, even when another runtime
                    ' hashed it differently, so saving it again updates that row. A hash that a
                    ' stored row of another feature already holds is stepped past, so the
                    ' insert-or-update procedure never overwrites that feature.
                    Using cm As SqlCommand = cn.CreateSQLCommand()
                        ' MIN picks the lowest AUTO_ID if several stored rows match the same
                        ' feature.
                        cm.CommandText = "SELECT MIN(AUTO_ID) FROM velvatix_REM_PROPERTY_FEATURES WHERE DTB=@DTB AND SITE=@SITE AND PROPERTY_ID=@PROPERTY_ID AND FEATURE_ID=@FEATURE_ID AND FEATURE_TYPE=@FEATURE_TYPE"
                        cm.Parameters.AddWithValue("@DTB", parent.DTB)
                        cm.Parameters.AddWithValue("@SITE", parent.SITE)
                        cm.Parameters.AddWithValue("@PROPERTY_ID", item.PropertyId.Trim())
                        cm.Parameters.AddWithValue("@FEATURE_ID", item.FeatureId.Trim())
                        cm.Parameters.AddWithValue("@FEATURE_TYPE", item.FeatureType)
                        Dim storedId As Object = cm.ExecuteScalar()
                        ' MIN over no rows returns NULL, which arrives as DBNull, so only a real
                        ' value replaces the hash.
                        If storedId IsNot Nothing AndAlso Not IsDBNull(storedId) Then
                            item._autoId = CInt(storedId)
                        Else
                            cm.CommandText = "SELECT COUNT(*) FROM velvatix_REM_PROPERTY_FEATURES WHERE DTB=@DTB AND SITE=@SITE AND AUTO_ID=@AUTO_ID"
                            cm.Parameters.AddWithValue("@AUTO_ID", item._autoId)
                            ' Steps past keys held by other rows: if the hash is 5000 and rows
                            ' hold 5000 and 5001, the loop ends at 5002.
                            While CInt(cm.ExecuteScalar()) > 0
                                item._autoId += 1
                                cm.Parameters("@AUTO_ID").Value = item._autoId
                            End While
                        End If
                    End Using
                    item.Insert(cn)
                Else
                    ' Existing lines keep the AutoId they were loaded with, so editing FeatureId or
                    ' FeatureType does not change the key sent. It is only derived when missing.
                    If item._autoId = 0 Then
                        item._autoId = String.Format("{0}.{1}.{2}", item.PropertyId, item.FeatureId, item.FeatureType).GetHashCode
                    End If
                    ' Update skips lines that were not edited.
                    item.Update(cn)
                End If
            Next

            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
