' Holds one company's audit switches, a set of Y/N flags read from a single reference-data row,
' and decides whether a given business object should be audited. GetAUDInfo keeps one shared
' instance in _aud for the company code held in _DTB, and fetches again through the CSLA data
' portal when that cache is empty or the company code in velvatixContext has changed.
' DataPortal_Fetch fills every flag string from the stored row, looking each one up by field name.
' Audit maps an object's runtime type to one flag and falls back to AuditList when that flag is
' off or the type is not listed. InvalidateCache and InvalidateCache1 drop the shared instance, so
' the next GetAUDInfo call loads it again.
Imports Csla
Imports velvatix.Helper
Namespace PS
<Serializable()> Public Class AUDInfo
    Inherits ReadOnlyBase(Of AUDInfo)
    Implements IComparable, IInfo
#Region " Business Methods "

    ''' <summary>
    ''' Table code that DataPortal_Fetch filters on: only rows whose VELVATIX_TB equals this text
    ''' are read as audit definitions.
    ''' </summary>
    Private Const AUD As String = "AUD"
    ''' <summary>
    ''' Shared cache of the last fetched instance, belonging to the company in _DTB. Nothing means
    ''' the next GetAUDInfo call must fetch. Because it is Shared, every caller in the application
    ''' domain receives the same object.
    ''' </summary>
    Private Shared _aud As AUDInfo = Nothing
    ''' <summary>
    ''' Shared company code used by the cache check, the fetch query, GetIdValue and Code. It stays
    ''' empty until the constructor or GetAUDInfo copies velvatixContext.CurrentBECode into it, and
    ''' each of them overwrites it on every call.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
#Region "Reflected Audit flags"
    ''' <summary>
    ''' Each flag below keeps the raw string read from the stored row and exposes it as a Boolean.
    ''' The Boolean is True only when the trimmed text equals "Y" in either case: " y" and "Y" give
    ''' True, while "N", "Yes" or an empty string give False. Fields start empty, so an instance
    ''' that was never filled from a row reports every flag as False.
    ''' </summary>
    Private _audCa As String = String.Empty
    Public ReadOnly Property AudCa() As Boolean
        Get
            Return (_audCa.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audAr As String = String.Empty
    Public ReadOnly Property AudAr() As Boolean
        Get
            Return (_audAr.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audAa As String = String.Empty
    Public ReadOnly Property AudAa() As Boolean
        Get
            Return (_audAa.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audAb As String = String.Empty
    Public ReadOnly Property AudAb() As Boolean
        Get
            Return (_audAb.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audNd As String = String.Empty
    Public ReadOnly Property AudNd() As Boolean
        Get
            Return (_audNd.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audNc As String = String.Empty
    Public ReadOnly Property AudNc() As Boolean
        Get
            Return (_audNc.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audCn As String = String.Empty
    Public ReadOnly Property AudCn() As Boolean
        Get
            Return (_audCn.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audCv As String = String.Empty
    Public ReadOnly Property AudCv() As Boolean
        Get
            Return (_audCv.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audDc As String = String.Empty
    Public ReadOnly Property AudDc() As Boolean
        Get
            Return (_audDc.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audJd As String = String.Empty
    Public ReadOnly Property AudJd() As Boolean
        Get
            Return (_audJd.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audJp As String = String.Empty
    Public ReadOnly Property AudJp() As Boolean
        Get
            Return (_audJp.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audNa As String = String.Empty
    Public ReadOnly Property AudNa() As Boolean
        Get
            Return (_audNa.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audBk As String = String.Empty
    Public ReadOnly Property AudBk() As Boolean
        Get
            Return (_audBk.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audIr As String = String.Empty
    Public ReadOnly Property AudIr() As Boolean
        Get
            Return (_audIr.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    ''' <summary>
    ''' AudLo and AudLoc are separate flags: Audit maps PB.LO to this one and EAM.LOC to the next.
    ''' </summary>
    Private _audLo As String = String.Empty
    Public ReadOnly Property AudLo() As Boolean
        Get
            Return (_audLo.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audLoc As String = String.Empty
    Public ReadOnly Property AudLoc() As Boolean
        Get
            Return (_audLoc.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audCl As String = String.Empty
    Public ReadOnly Property AudCl() As Boolean
        Get
            Return (_audCl.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audSn As String = String.Empty
    Public ReadOnly Property AudSn() As Boolean
        Get
            Return (_audSn.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audMd As String = String.Empty
    Public ReadOnly Property AudMd() As Boolean
        Get
            Return (_audMd.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audMp As String = String.Empty
    Public ReadOnly Property AudMp() As Boolean
        Get
            Return (_audMp.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    ''' <summary>
    ''' Audit reads this single flag for four different business types: LA.LD, PI.BD, HR.HRBD and
    ''' PO.POBD. Turning it on or off changes all four together.
    ''' </summary>
    Private _audLd As String = String.Empty
    Public ReadOnly Property AudLd() As Boolean
        Get
            Return (_audLd.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audDb As String = String.Empty
    Public ReadOnly Property AudDb() As Boolean
        Get
            Return (_audDb.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audRd As String = String.Empty
    Public ReadOnly Property AudRd() As Boolean
        Get
            Return (_audRd.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audOd As String = String.Empty
    Public ReadOnly Property AudOd() As Boolean
        Get
            Return (_audOd.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audOg As String = String.Empty
    Public ReadOnly Property AudOg() As Boolean
        Get
            Return (_audOg.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audLq As String = String.Empty
    Public ReadOnly Property AudLq() As Boolean
        Get
            Return (_audLq.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    ''' <summary>
    ''' Unlike most getters, this one does not trim before comparing. DataPortal_Fetch already trims
    ''' the value it stores, so a fetched " Y" still reads as True.
    ''' </summary>
    Private _audJline As String = String.Empty
    Public ReadOnly Property AudJline() As Boolean
        Get
            Return (_audJline.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    ''' <summary>
    ''' Compared without Trim, like AudJline. The fetch trims the stored value, so padding in the
    ''' row does not change the result.
    ''' </summary>
    Private _audHoldJournal As String = String.Empty
    Public ReadOnly Property AudHoldJournal() As Boolean
        Get
            Return (_audHoldJournal.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audARLQ As String = String.Empty
    Public ReadOnly Property AudARLQ() As Boolean
        Get
            Return (_audARLQ.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audCtr As String = String.Empty
    Public ReadOnly Property AudCtr() As Boolean
        Get
            Return (_audCtr.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audPro As String = String.Empty
    Public ReadOnly Property AudPro() As Boolean
        Get
            Return (_audPro.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audPre As String = String.Empty
    Public ReadOnly Property AudPre() As Boolean
        Get
            Return (_audPre.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audIa As String = String.Empty
    Public ReadOnly Property AudIa() As Boolean
        Get
            Return (_audIa.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audMv As String = String.Empty
    Public ReadOnly Property AudMv() As Boolean
        Get
            Return (_audMv.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audMline As String = String.Empty
    Public ReadOnly Property AudMline() As Boolean
        Get
            Return (_audMline.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audMILine As String = String.Empty
    Public ReadOnly Property AudMILine() As Boolean
        Get
            Return (_audMILine.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audWBI As String = String.Empty
    Public ReadOnly Property AudWBI() As Boolean
        Get
            Return (_audWBI.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audBIV As String = String.Empty
    Public ReadOnly Property AudBIV() As Boolean
        Get
            Return (_audBIV.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audFCV As String = String.Empty
    Public ReadOnly Property AudFCV() As Boolean
        Get
            Return (_audFCV.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audFCA As String = String.Empty
    Public ReadOnly Property AudFCA() As Boolean
        Get
            Return (_audFCA.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audEPR As String = String.Empty
    Public ReadOnly Property AudEPR() As Boolean
        Get
            Return (_audEPR.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audEMP As String = String.Empty
    Public ReadOnly Property AudEMP() As Boolean
        Get
            Return (_audEMP.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audCER As String = String.Empty
    Public ReadOnly Property AudCER() As Boolean
        Get
            Return (_audCER.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audEAS As String = String.Empty
    Public ReadOnly Property AudEAS() As Boolean
        Get
            Return (_audEAS.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audECV As String = String.Empty
    Public ReadOnly Property AudECV() As Boolean
        Get
            Return (_audECV.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audEEV As String = String.Empty
    Public ReadOnly Property AudEEV() As Boolean
        Get
            Return (_audEEV.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audEHR As String = String.Empty
    Public ReadOnly Property AudEHR() As Boolean
        Get
            Return (_audEHR.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audELC As String = String.Empty
    Public ReadOnly Property AudELC() As Boolean
        Get
            Return (_audELC.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audESN As String = String.Empty
    Public ReadOnly Property AudESN() As Boolean
        Get
            Return (_audESN.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audINS As String = String.Empty
    Public ReadOnly Property AudINS() As Boolean
        Get
            Return (_audINS.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audWLO As String = String.Empty
    Public ReadOnly Property AudWLO() As Boolean
        Get
            Return (_audWLO.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audLTN As String = String.Empty
    Public ReadOnly Property AudLTN() As Boolean
        Get
            Return (_audLTN.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audEAH As String = String.Empty
    Public ReadOnly Property AudEAH() As Boolean
        Get
            Return (_audEAH.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audEAD As String = String.Empty
    Public ReadOnly Property AudEAD() As Boolean
        Get
            Return (_audEAD.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audTSH As String = String.Empty
    Public ReadOnly Property AudTSH() As Boolean
        Get
            Return (_audTSH.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Private _audWO As String = String.Empty
    Public ReadOnly Property AudWO() As Boolean
        Get
            Return (_audWO.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audWOP As String = String.Empty
    Public ReadOnly Property AudWOP() As Boolean
        Get
            Return (_audWOP.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audWOL As String = String.Empty
    Public ReadOnly Property AudWOL() As Boolean
        Get
            Return (_audWOL.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Private _audWOE As String = String.Empty
    Public ReadOnly Property AudWOE() As Boolean
        Get
            Return (_audWOE.Trim.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

#End Region 'Reflected Audit flags

    ''' <summary>
    ''' The CSLA identity comes from the shared company code, so it reflects the current _DTB rather
    ''' than the code at fetch time. For example, with _DTB = "ABC" the id is "ABC_AUDIT_DEF".
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return String.Format("{0}_AUDIT_DEF", _DTB)

    End Function

    ' Implements IComparable.CompareTo - provides default sort order.
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

        ' The result is 0 for every argument, so sorting treats all instances as equal.
        Dim Milestone As String = IDObject.ToString
        Return 0

    End Function

#End Region

#Region "IInfo interface"

    ''' <summary>
    ''' Returns the shared _DTB, that is, the company of the most recently constructed or refreshed
    ''' instance. This is not necessarily the company this particular instance was loaded for.
    ''' </summary>
    ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return AUDInfo._DTB
        End Get
    End Property
    ''' <summary>
    ''' This definition has no lookup key, so the IInfo lookup is always an empty string.
    ''' </summary>
    ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' A fixed label, the same for every company.
    ''' </summary>
    ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return "Audit definition"
        End Get
    End Property

    ''' <summary>
    ''' Clears both this class's shared instance and the AuditList cache. The shared InvalidateCache
    ''' below clears only the first.
    ''' </summary>
    Public Sub InvalidateCache1()
        _aud = Nothing
        AuditList.InvalidateCache()
    End Sub
#End Region
    ''' <summary>
    ''' Answers whether obj should be audited. It first checks the flag tied to the object's exact
    ''' runtime type, then asks AuditList under the type's class-schema name. Call it on an instance
    ''' from GetAUDInfo, because a directly built or fallback instance has every flag False and so
    ''' depends wholly on AuditList.
    ''' </summary>
    Function Audit(ByVal obj As Object) As Boolean
        ' A missing object is never audited, and AuditList is not consulted for it.
        If obj Is Nothing Then Return False
        Dim ret As Boolean = False

        ' Matching compares full type-name strings, so only the exact runtime type hits a case. A
        ' subclass of a listed type has a different name, leaves ret False and is decided by
        ' AuditList alone.
        Select Case obj.GetType.ToString
            ' These four types share AudLd; any other type in this list has its own flag.
            Case GetType(velvatix.BO.LA.LD).ToString, GetType(velvatix.BO.PI.BD).ToString, GetType(velvatix.BO.HR.HRBD).ToString, GetType(velvatix.BO.PO.POBD).ToString
                ret = Me.AudLd
            Case GetType(velvatix.BO.LA.CA).ToString
                ret = Me.AudCa
            Case GetType(velvatix.BO.LA.SN).ToString
                ret = Me.AudSn
            Case GetType(velvatix.BO.LA.CL).ToString
                ret = Me.AudCl
            Case GetType(velvatix.BO.FA.AR).ToString
                ret = Me.AudAr
            Case GetType(velvatix.BO.FA.AB).ToString
                ret = Me.AudAb
            Case GetType(velvatix.BO.FA.AA).ToString
                ret = Me.AudAa
            Case GetType(velvatix.BO.LA.NA).ToString
                ret = Me.AudNa
            Case GetType(velvatix.BO.LA.NC).ToString
                ret = Me.AudNc
            Case GetType(velvatix.BO.LA.ND).ToString
                ret = Me.AudNd
            Case GetType(velvatix.BO.LA.CN).ToString
                ret = Me.AudCn
            Case GetType(velvatix.BO.LA.CV).ToString
                ret = Me.AudCv
            Case GetType(velvatix.BO.LA.DC).ToString
                ret = Me.AudDc
            Case GetType(velvatix.BO.LA.BK).ToString
                ret = Me.AudBk
            Case GetType(velvatix.BO.LA.JD).ToString
                ret = Me.AudJd
            Case GetType(velvatix.BO.LA.JP).ToString
                ret = Me.AudJp
            Case GetType(velvatix.BO.LA.LQ).ToString
                ret = Me.AudLq
            ' JLine uses AudJline, which is compared without Trim; the fetch has already trimmed
            ' its value.
            Case GetType(velvatix.BO.LA.JLine).ToString
                ret = Me.AudJline
            Case GetType(DB).ToString
                ret = Me.AudDb
            Case GetType(velvatix.UsrMan.OD).ToString
                ret = Me.AudOd
            Case GetType(velvatix.UsrMan.OG).ToString
                ret = Me.AudOg
            Case GetType(velvatix.BO.PB.LO).ToString
                ret = Me.AudLo
            Case GetType(velvatix.BO.EAM.LOC).ToString
                ret = Me.AudLoc
            Case GetType(velvatix.BO.PB.IR).ToString
                ret = Me.AudIr
            Case GetType(velvatix.BO.RE.ARLQ).ToString
                ret = Me.AudARLQ
            Case GetType(velvatix.BO.RE.PRO).ToString
                ret = Me.AudPro
            Case GetType(velvatix.BO.RE.CTR).ToString
                ret = Me.AudCtr
            Case GetType(velvatix.BO.RE.PRE).ToString
                ret = Me.AudPre
            Case GetType(velvatix.BO.PI.IA).ToString
                ret = Me.AudIa
            Case GetType(velvatix.BO.PI.MLine).ToString
                ret = Me.AudMline
            Case GetType(velvatix.BO.PI.MILine).ToString
                ret = Me.AudMILine
            Case GetType(velvatix.BO.PCM.WBI).ToString
                ret = Me.AudWBI
            Case GetType(velvatix.BO.PCM.BIV).ToString
                ret = Me.AudBIV
            Case GetType(velvatix.BO.PCM.FCV).ToString
                ret = Me.AudFCV
            Case GetType(velvatix.BO.PCM.FCA).ToString
                ret = Me.AudFCA
            Case GetType(velvatix.BO.HR.EPR).ToString
                ret = Me.AudEPR
            Case GetType(velvatix.BO.HR.EMP).ToString
                ret = Me.AudEMP
            Case GetType(velvatix.BO.HR.CER).ToString
                ret = Me.AudCER
            Case GetType(velvatix.BO.HR.EAS).ToString
                ret = Me.AudEAS
            Case GetType(velvatix.BO.HR.ECV).ToString
                ret = Me.AudECV
            Case GetType(velvatix.BO.HR.EEV).ToString
                ret = Me.AudEEV
            Case GetType(velvatix.BO.HR.EHR).ToString
                ret = Me.AudEHR
            Case GetType(velvatix.BO.HR.ELC).ToString
                ret = Me.AudELC
            Case GetType(velvatix.BO.HR.ESN).ToString
                ret = Me.AudESN
            Case GetType(velvatix.BO.HR.TSH).ToString
                ret = Me.AudTSH
            Case GetType(velvatix.BO.HR.WLO).ToString
                ret = Me.AudWLO
            Case GetType(velvatix.BO.LA.LTN).ToString
                ret = Me.AudLTN
            Case GetType(velvatix.BO.HR.EAH).ToString
                ret = Me.AudEAH
            Case GetType(velvatix.BO.HR.EAD).ToString
                ret = Me.AudEAD
            Case GetType(velvatix.BO.CSM.WO).ToString
                ret = Me.AudWO
            Case GetType(velvatix.BO.CSM.WOP).ToString
                ret = Me.AudWOP
            Case GetType(velvatix.BO.CSM.WOE).ToString
                ret = Me.AudWOE
            Case GetType(velvatix.BO.CSM.WOL).ToString
                ret = Me.AudWOL
        End Select

        ' OrElse short-circuits: AuditList.Audit runs only when the type-specific flag is False or
        ' the type matched no case. For example, an LA.CA object with AudCa True returns True
        ' without calling AuditList, while with AudCa False the AuditList answer decides.
        Return ret OrElse AuditList.Audit(obj.GetType.ToClassSchemaName())
    End Function

    ''' <summary>
    ''' Returns an instance with every flag False. Its constructor still compares and updates the
    ''' shared _DTB, so building one after a company switch also clears the _aud cache.
    ''' </summary>
    Friend Shared Function EmptyAUDInfo() As AUDInfo
        Dim info As New AUDInfo
        Return info
    End Function
    ''' <summary>
    ''' Returns the shared audit definition for the company in velvatixContext.CurrentBECode. It
    ''' fetches only when needed, and on any failure it returns an all-False instance instead of
    ''' throwing.
    ''' </summary>
    Public Shared Function GetAUDInfo() As AUDInfo

        Try
            ' Fetch again when nothing is cached or the company changed. For example, if the cache
            ' was filled for "A" and the context now says "B", _DTB becomes "B" before the fetch,
            ' so the query reads B's row.
            If _aud Is Nothing OrElse AUDInfo._DTB <> Context.velvatixContext.CurrentBECode Then
                _DTB = Context.velvatixContext.CurrentBECode
                ' _DTB must be set before this call, because DataPortal_Fetch reads it for its
                ' query and the empty Criteria carries no company code.
                _aud = DataPortal.Fetch(Of AUDInfo)(New Criteria)
            End If
            ' Callers all get the same cached object, whose flags stay fixed until the cache is
            ' cleared or the company changes.
            Return _aud
        Catch ex As Exception
            ' Clearing the cache makes the next call try the fetch again instead of keeping a
            ' half-loaded or stale result.
            _aud = Nothing
            ' The fallback has all flags empty, so Audit then depends only on AuditList. The
            ' constructor run here also updates _DTB to the current company.
            Return New AUDInfo
        End Try

    End Function

    ''' <summary>
    ''' Drops only this class's cached instance; the AuditList cache is left as it is. The next
    ''' GetAUDInfo call fetches the row again.
    ''' </summary>
    Public Shared Sub InvalidateCache()

        _aud = Nothing

    End Sub

#Region " Constructors "

    ''' <summary>
    ''' Every construction, including the one made by the data portal and the empty fallbacks, syncs
    ''' the shared state. If the context company differs from _DTB, the cached instance is discarded
    ''' because it belongs to another company.
    ''' </summary>
    Private Sub New()
        ' prevent direct creation

        If AUDInfo._DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then _aud = Nothing
        ' _DTB is always left equal to the current context company after construction, whether or
        ' not it changed.
        AUDInfo._DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries no fields, because the company code for the query comes from the shared _DTB rather
    ''' than from the criteria.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
    End Class

    ''' <summary>
    ''' Fills this instance from the reference row of the current company. Called by the CSLA data
    ''' portal through GetAUDInfo, it expects _DTB to be set already. If no row matches, every flag
    ''' stays empty and so reads as False.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            ' The company code must match both VELVATIX_DB and KEY_FIELDS, and the table code must
            ' be "AUD".
            Dim auds = (From _AUD In ctx.DataContext.velvatix_RFMSCs _
                        Where _AUD.VELVATIX_DB = _DTB AndAlso _AUD.VELVATIX_TB = AUD AndAlso _AUD.KEY_FIELDS = _DTB _
                        Select _AUD)


            ' Only the first matching record is used; the Exit For at the end of the body stops
            ' after it.
            For Each rec As velvatix_RFMSC In auds
                ' Trailing blanks are removed from the stored text before the fields are extracted
                ' from it by name.
                Dim row As String = rec.PSM_DATA.TrimEnd
                ' Each flag is pulled from the row by its field name through ClassSchema(Of AUD)
                ' and trimmed, so the getters' comparison sees no padding.
                _audCa = ClassSchema(Of AUD).GetSubData("_audCa", row).Trim
                _audAr = ClassSchema(Of AUD).GetSubData("_audAr", row).Trim
                _audAa = ClassSchema(Of AUD).GetSubData("_audAa", row).Trim
                _audNd = ClassSchema(Of AUD).GetSubData("_audNd", row).Trim
                _audNc = ClassSchema(Of AUD).GetSubData("_audNc", row).Trim
                _audJd = ClassSchema(Of AUD).GetSubData("_audJd", row).Trim
                _audJp = ClassSchema(Of AUD).GetSubData("_audJp", row).Trim
                _audNa = ClassSchema(Of AUD).GetSubData("_audNa", row).Trim
                _audBk = ClassSchema(Of AUD).GetSubData("_audBk", row).Trim
                _audIr = ClassSchema(Of AUD).GetSubData("_audIr", row).Trim
                _audLo = ClassSchema(Of AUD).GetSubData("_audLo", row).Trim
                _audLoc = ClassSchema(Of AUD).GetSubData("_audLoc", row).Trim
                _audCl = ClassSchema(Of AUD).GetSubData("_audCl", row).Trim
                _audSn = ClassSchema(Of AUD).GetSubData("_audSn", row).Trim
                _audMd = ClassSchema(Of AUD).GetSubData("_audMd", row).Trim
                _audMp = ClassSchema(Of AUD).GetSubData("_audMp", row).Trim
                _audLd = ClassSchema(Of AUD).GetSubData("_audLd", row).Trim
                _audDb = ClassSchema(Of AUD).GetSubData("_audDb", row).Trim
                _audRd = ClassSchema(Of AUD).GetSubData("_audRd", row).Trim
                _audOd = ClassSchema(Of AUD).GetSubData("_audOd", row).Trim
                _audOg = ClassSchema(Of AUD).GetSubData("_audOg", row).Trim
                _audCn = ClassSchema(Of AUD).GetSubData("_audCn", row).Trim
                _audCv = ClassSchema(Of AUD).GetSubData("_audCv", row).Trim
                _audDc = ClassSchema(Of AUD).GetSubData("_audDC", row).Trim
                _audLq = ClassSchema(Of AUD).GetSubData("_audLq", row).Trim
                _audJline = ClassSchema(Of AUD).GetSubData("_audJline", row).Trim
                _audJline = ClassSchema(Of AUD).GetSubData("_audJline", row).Trim
                _audHoldJournal = ClassSchema(Of AUD).GetSubData("_audHoldJournal", row).Trim
                _audARLQ = ClassSchema(Of AUD).GetSubData("_audARLQ", row).Trim
                _audCtr = ClassSchema(Of AUD).GetSubData("_audCtr", row).Trim
                _audPro = ClassSchema(Of AUD).GetSubData("_audPro", row).Trim
                _audPre = ClassSchema(Of AUD).GetSubData("_audPre", row).Trim
                _audIa = ClassSchema(Of AUD).GetSubData("_audIa", row).Trim
                _audMv = ClassSchema(Of AUD).GetSubData("_audMv", row).Trim
                _audMILine = ClassSchema(Of AUD).GetSubData("_audMILine", row).Trim
                _audMline = ClassSchema(Of AUD).GetSubData("_audMline", row).Trim
                _audWBI = ClassSchema(Of AUD).GetSubData("_audWBI", row).Trim
                _audBIV = ClassSchema(Of AUD).GetSubData("_audBIV", row).Trim
                _audFCV = ClassSchema(Of AUD).GetSubData("_audFCV", row).Trim
                _audFCA = ClassSchema(Of AUD).GetSubData("_audFCA", row).Trim
                _audAb = ClassSchema(Of AUD).GetSubData("_audAb", row).Trim
                _audEPR = ClassSchema(Of AUD).GetSubData("_audEPR", row).Trim
                _audEMP = ClassSchema(Of AUD).GetSubData("_audEMP", row).Trim
                _audCER = ClassSchema(Of AUD).GetSubData("_audCER", row).Trim
                _audEAS = ClassSchema(Of AUD).GetSubData("_audEAS", row).Trim
                _audECV = ClassSchema(Of AUD).GetSubData("_audECV", row).Trim
                _audEEV = ClassSchema(Of AUD).GetSubData("_audEEV", row).Trim
                _audEHR = ClassSchema(Of AUD).GetSubData("_audEHR", row).Trim
                _audELC = ClassSchema(Of AUD).GetSubData("_audELC", row).Trim
                _audESN = ClassSchema(Of AUD).GetSubData("_audESN", row).Trim
                _audINS = ClassSchema(Of AUD).GetSubData("_audINS", row).Trim
                _audTSH = ClassSchema(Of AUD).GetSubData("_audTSH", row).Trim
                _audWLO = ClassSchema(Of AUD).GetSubData("_audWLO", row).Trim
                _audLTN = ClassSchema(Of AUD).GetSubData("_audLTN", row).Trim
                _audEAH = ClassSchema(Of AUD).GetSubData("_audEAH", row).Trim
                _audEAD = ClassSchema(Of AUD).GetSubData("_audEAD", row).Trim
                _audWO = ClassSchema(Of AUD).GetSubData("_audWO", row).Trim
                _audWOP = ClassSchema(Of AUD).GetSubData("_audWOP", row).Trim
                _audWOL = ClassSchema(Of AUD).GetSubData("_audWOL", row).Trim
                _audWOE = ClassSchema(Of AUD).GetSubData("_audWOE", row).Trim
                ' Leaves after the first record, so any further rows matching the same company and
                ' table code are ignored.
                Exit For
            Next
        End Using

    End Sub

#End Region

End Class
End Namespace
