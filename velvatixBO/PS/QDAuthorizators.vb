Option Strict On
Imports System.Xml.Linq
Imports velvatix.Helper
Imports velvatix.UsrMan

Namespace PS

    ''' <summary>
    ''' Worksheet with one entry per table known to SQLBuilder. Each entry can be mapped to a
    ''' user-defined class name for a single operator group.
    ''' </summary>
    Public Class QDAuthorizators
        Inherits List(Of QDAuthorizator)
        Implements IQueryWorkSheet

        Private _DTB As String = String.Empty
        Private _OG As String = String.Empty

        ''' <summary>
        ''' The business entity and the current user's operator group are captured here. LoadData
        ''' can replace the operator group, but the entity stays fixed for Save to check.
        ''' </summary>
        Private Sub New()
            _DTB = Context.velvatixContext.CurrentBECode()
            _OG = ODInfoList.GetODInfo(Context.velvatixContext.CurrentUserCode()).RoleId
        End Sub

        ''' <summary>
        ''' An empty QD Authorizators list
        ''' </summary>
        Public Shared Function EmptyAuthorizators() As QDAuthorizators
            Dim abo As New QDAuthorizators
            ' Entries start with no class name. LoadData fills class names in from the stored
            ' mapping.
            For Each tinfo As SQLBuilder.TableInfo In SQLBuilder.TableInfoList.GetTableInfoList()
                Dim qa As New QDAuthorizator(tinfo.Code)
                qa._descriptn = tinfo.Description
                qa._lookup = tinfo.LookUp
                abo.Add(qa)
            Next
            Return abo
        End Function

        ''' <summary>
        ''' Save data to repository by an automation job. 
        ''' New data will be automatically inserted and existing data will be updated  
        ''' </summary>
        ''' <returns>The number of records affected, zero if no record is written</returns>
        Public Function Save() As Integer
            ' Stops with a business rule message when the current business entity is not the one
            ' this list was built in.
            If Not _DTB.Equals(Context.velvatixContext.CurrentBECode()) Then BusinessRuleStop(SatResourceProxy.ResStr("Editing QD Authorization is created for Business Entity {0}. You are in {1} now."), _DTB, Context.velvatixContext.CurrentBECode())
            Dim rps = New BO.RFMSCRepository
            ' just save records with non empty class name
            Dim userAuth = (From _map As QDAuthorizator In Me Where Not String.IsNullOrEmpty(_map.ClassName)).ToList
            ' prepare the Write QD relevant user defined classes mapping definitions
            Dim xContent As XElement = New XElement("QDMapping", From _fa As QDAuthorizator In userAuth _
                            Select New XElement("fa", New XAttribute("k", _fa.QDSource), New XAttribute("v", _fa.ClassName), ""))
            ' The repository key is the operator group fitted to 5 characters with spaces,
            ' followed by "_QD2Class". The value is the compressed XML, with one fa element per
            ' mapping: k holds the source and v the class name.
            rps.SaveToRepository(StrUtilities.FitRight(_OG, 5, " "c) + "_QD2Class", Compressor.Compress(xContent.ToString), False)
            ' This is the count of entries that had a class name. When there are none it returns
            ' zero, but an empty QDMapping is still written.
            Return userAuth.Count
        End Function

        ''' <summary>
        ''' Load existing user defined Quickdata Authorization from database
        ''' </summary>
        ''' <param name="NeedBuild">This parameter is not used</param>
        Public Sub LoadData(pOperatorGroup As String, Optional NeedBuild As Boolean = True)
            Dim abo = Me
            _OG = pOperatorGroup
            ' The cache is cleared and the operator group set before the first GetMapping call, so
            ' the lookup below is made for pOperatorGroup.
            QDAuthorizatorInfo.InvalidateCache()
            QDAuthorizatorInfo.OG = pOperatorGroup
            ' now go thru the authorizators to map classes to their relevant user defined ones
            For Each auth In abo
                ' Sources with no stored mapping have their class name cleared.
                If QDAuthorizatorInfo.GetMapping().ContainsKey(auth.QDSource) Then auth.ClassName = QDAuthorizatorInfo.GetMapping()(auth.QDSource) Else auth.ClassName = String.Empty
            Next
        End Sub

        ''' <summary>
        ''' Find shortcut linked command
        ''' </summary>
        ''' <param name="shortcut">Assigned shortcut</param>
        Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return Helper.Action.CommandOf(shortcut)
        End Function

        ''' <summary>
        ''' Get extended description
        ''' </summary>
        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Format(SatResourceProxy.ResStr("For operator group: {0}"), _OG)
        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "OP"
        End Function

        ''' <summary>
        ''' NA
        ''' </summary>
        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return String.Empty
        End Function

        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return {"Amend", "SaveQD"}
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return "velvatix.BO.PS.QDAA"
        End Function

        ''' <summary>
        ''' Save content by a job. 
        ''' </summary>
        ''' <param name="zPostOption">It is not used for this case</param>
        Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            ' Returns the mapping count from Save, boxed as Object.
            Return Save()
        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

        End Sub

    End Class

End Namespace
