' Supplies label text for the current business entity from a single XML record and keeps one
' shared, cached instance. GetLabel and HasLabel both go through GetLBLInfo, which refetches
' through the CSLA data portal when nothing is cached or the current BE code has changed since the
' last load. DataPortal_Fetch turns each non-empty attribute of the record's XML into a dictionary
' entry keyed by its normalized name. GetLabel falls back to SatResourceProxy.ResStr for keys not
' found there.
Imports Csla
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports velvatix.Helper
Imports System.Linq.Expressions

Namespace PO
<Serializable()> _
Public Class LBLInfo
    Inherits ReadOnlyBase(Of LBLInfo)
    Implements System.IComparable
    Implements velvatix.Helper.IInfo


    Private Shared _info As LBLInfo


#Region "Caching Business Collection"

    ''' <summary>
    ''' Holds the BE code the cached instance was loaded for; DataPortal_Fetch filters on this
    ''' shared value, so GetLBLInfo sets it before fetching.
    ''' </summary>
    Private Shared _DTB As String = String.Empty

    ''' <summary>
    ''' Obtient une étiquette
    ''' </summary>
    ''' <param name="LabelID">ID d'étiquette (VELVATIX_TB et Nom du champ séparés par un point. Ex. ZPL.NOMPROD</param>
    Public Shared Function GetLabel(ByVal LabelID As String) As String
        ' Attributes with empty values are never stored, so their labels also come from the
        ' resource lookup.
        If GetLBLInfo()._dictionary.ContainsKey(LabelID) Then
            Return GetLBLInfo()._dictionary(LabelID)
        Else
            Return SatResourceProxy.ResStr(LabelID)
        End If
    End Function

    ''' <summary>
    ''' Indique si la table d'étiquette possède un label donné
    ''' </summary>
    ''' <param name="LabelID">ID d'étiquette (VELVATIX_TB et Nom du champ séparés par un point. Ex. ZPL.NOMPROD</param>
    Public Shared Function HasLabel(ByVal LabelID As String) As Boolean
        Return GetLBLInfo()._dictionary.ContainsKey(LabelID)
    End Function

    Protected Overrides Function GetIdValue() As Object
        Return "LBLInfo"
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        Dim ID As String = IDObject.ToString

        Return 0

    End Function

#Region "Propriétés et Méthodes Partagées"
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Clearing the instance makes the next GetLBLInfo call reload, even when the BE code has not
    ''' changed.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _info = Nothing
    End Sub

    Public Sub InvalidateCache1()
        LBLInfo.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Retourne les informations de tous les LBL
    ''' </summary>
    ''' <remarks>
    ''' Cette fonction inclu la logique de cache.
    ''' </remarks>
    Friend Shared Function GetLBLInfo() As LBLInfo
        ' For example, after a load for BE "A", a switch to BE "B" discards the "A" labels and
        ' fetches again.
        If _info Is Nothing OrElse Not _DTB.Equals(Context.velvatixContext.CurrentBECode) Then
            _DTB = Context.velvatixContext.CurrentBECode
            _info = DataPortal.Fetch(Of LBLInfo)(New Criteria())
        End If

        Return _info

    End Function

#End Region

#End Region

    Private Sub New()
    End Sub


    Private _dictionary As New Dictionary(Of String, String)

    ''' <summary>
    ''' Chargement des informations.
    ''' </summary>
    ''' <param name="criteria"></param>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Reads at most one row, from table "ZPL", whose database and key fields both equal
            ' the BE code; with no row the dictionary stays empty and every label comes from
            ' resources.
            Dim lbl = From _LBL In ctx.DataContext.velvatix_RFMSCs Where _LBL.VELVATIX_DB = _DTB And _LBL.VELVATIX_TB = "ZPL" And _LBL.KEY_FIELDS = _DTB Take 1

            For Each _LBL In lbl
                Dim data As String = _LBL.PSM_DATA.TrimEnd

                ' Clearing first means a reload never keeps entries from an earlier parse.
                _dictionary.Clear()
                Try
                    Dim xe As XElement = XElement.Parse(data)
                    For Each xaChild As XAttribute In xe.Attributes
                        If Not String.IsNullOrEmpty(xaChild.Value) Then
                            ' Two attributes that normalize to the same key make Add throw; the
                            ' catch then logs it and keeps only the entries added before the
                            ' duplicate.
                            _dictionary.Add(NormalizeName(xaChild.Name.ToString), xaChild.Value.Trim)
                        End If
                    Next
                Catch ex As Exception
                    'couche les erreurs d'XML malformé
                    TextLogger.Log(ex)
                End Try

            Next
        End Using
    End Sub
    Private Shared Function NormalizeName(ByVal _fieldName As String) As String
        ' For example "nom_prod" becomes "nom_Prod" here and then "nomProd" once the underscores
        ' are removed.
        For Each match As Match In Regex.Matches(_fieldName, "_[A-Z,a-z,0-9]")
            _fieldName = _fieldName.Replace(match.Value, match.Value.ToUpper)
        Next
        Return _fieldName.Replace("_", String.Empty)
    End Function

    ''' <summary>
    ''' Carries no data; the fetch filter comes from the shared BE code instead.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class

End Class

End Namespace
