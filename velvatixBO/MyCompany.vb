''' <summary>
''' Works out an employee's working locations from their HR assignment records, then derives the
''' staff below those locations and the bosses above them. WorkingLocOfEmpl is the base lookup, and
''' the "My" functions call it for the current context employee. Staff lookups collect employees
''' assigned to each location and to each location in its MyChildren, deduplicating by employee
''' code. Boss lookups walk primary locations until one has a parent, then return that parent
''' location's employees. The email and phone helpers join the fields of the resulting records with
''' semicolons.
''' </summary>
Public Module MyCompany
#Region " Quick Working LOC Functions "
  Public Function PrimaryWorkingLocOfEmpl(pEmplCode As String) As BO.HR.EAWInfo
    ' The first assignment that is not suspended and not concurrent wins, so the result depends on
    ' the order GetEAWInfoListByEMP returns. With no match, EmptyEAWInfo(0) is returned rather
    ' than Nothing.
    Dim l = BO.HR.EAWInfoList.GetEAWInfoListByEMP(pEmplCode)
    Dim l1 = (From info In l
                Where String.IsNullOrEmpty(info.Suspend) AndAlso Not info.Concurrent).ToList
    If l1.Count > 0 Then
      Return l1(0)
    End If
    Return BO.HR.EAWInfo.EmptyEAWInfo(0)
  End Function
  Public Function WorkingLocOfEmpl(pEmplCode As String, Optional PrimaryOnly As Boolean = False) As List(Of String)
    Dim result As New List(Of String)
    ' An empty or Nothing code returns an empty list without querying assignments.
    If String.IsNullOrEmpty(pEmplCode) Then Return result
    Dim l = BO.HR.EAWInfoList.GetEAWInfoListByEMP(pEmplCode)
    If PrimaryOnly Then
      ' Concurrent assignments are dropped here. Distinct collapses several assignments at the
      ' same location into one location id.
      result = (From info In l
                Where String.IsNullOrEmpty(info.Suspend) AndAlso Not info.Concurrent
                Select info.WloId).Distinct.ToList
    Else
      result = (From info In l
                Where String.IsNullOrEmpty(info.Suspend)
                Select info.WloId).Distinct.ToList
    End If
    Return result
  End Function
  Public Function MyWLOs(Optional PrimaryOnly As Boolean = False) As List(Of String)
    Dim pEmplCode = Helper.Context.velvatixContext.EmplCode
    Return WorkingLocOfEmpl(pEmplCode, PrimaryOnly)
  End Function
  Public Function MyStaffEmail(Optional PlusMe As Boolean = False) As String
    Dim arr = MyStaffInfos(PlusMe)
    If arr.Count = 0 Then Return String.Empty
    ' Emails are not deduplicated here, unlike MyBossEmail, so each staff record contributes one
    ' entry in list order.
    Return String.Join(";", (From itm In arr Select itm.Email).ToArray)
  End Function
  Public Function MyStaffCellPhone(Optional PlusMe As Boolean = False) As String
    Dim arr = MyStaffInfos(PlusMe)
    If arr.Count = 0 Then Return String.Empty
    Return String.Join(";", (From itm In arr Select itm.CellPhone).ToArray)
  End Function
  Public Function MyStaff(Optional PlusMe As Boolean = True) As List(Of String)

    Dim result As New List(Of String)

    ' An HR admin gets every employee code, and PlusMe is not applied on this path.
    If HR.HRBDInfo.GetHRBDInfo.ImHRAdmin Then
      Return (From eml In HR.EMPInfoList.GetEMPInfoList Select eml.EmplCode).ToList
    End If
    ' MyWLOs is called with its default, so concurrent assignments also contribute locations.
    For Each wlo1 In MyWLOs
      Dim l1 As BO.HR.WLOInfo = BO.HR.WLOInfoList.GetWLOInfo(wlo1)
      For Each info1 As HR.EAWInfo In BO.HR.EAWInfoList.GetEAWInfoListByWLO(l1.WloId)
        If Not result.Contains(info1.EmplCode) Then
          result.Add(info1.EmplCode)
        End If
      Next
      For Each wlo2 In l1.MyChildren
        For Each info2 As HR.EAWInfo In BO.HR.EAWInfoList.GetEAWInfoListByWLO(wlo2.WloId)
          If Not result.Contains(info2.EmplCode) Then
            result.Add(info2.EmplCode)
          End If
        Next
      Next
    Next
    ' The current employee is added or removed even when none of their locations contain them. For
    ' example, PlusMe False drops their own code if a location listed it.
    Dim it = Helper.Context.velvatixContext.EmplCode
    If Not String.IsNullOrEmpty(it) Then
      If PlusMe Then
        If Not result.Contains(it) Then result.Add(it)
      Else
        If result.Contains(it) Then result.Remove(it)
      End If

      Return result
    End If
    Return result
  End Function
  Public Function MyStaffInfos(Optional PlusMe As Boolean = True) As List(Of BO.HR.EMPInfo)
    Dim result As New List(Of HR.EMPInfo)
    Dim resultCodes As New List(Of String)
    For Each wlo1 In MyWLOs
      Dim l1 As BO.HR.WLOInfo = BO.HR.WLOInfoList.GetWLOInfo(wlo1)
      'Thêm nhân viên trong chính loc này
      If PlusMe Then
        ' PlusMe also controls whether employees at the locations themselves are included. With
        ' False, only employees at child locations are collected. Unlike MyStaff, there is no HR
        ' admin shortcut.
        For Each info1 As HR.EAWInfo In BO.HR.EAWInfoList.GetEAWInfoListByWLO(l1.WloId)
          If Not resultCodes.Contains(info1.EmplCode) Then
            result.Add(info1.GetEmpInfo)
            resultCodes.Add(info1.EmplCode)
          End If
        Next
      End If

      For Each wlo2 In l1.MyChildren
        For Each info2 As HR.EAWInfo In BO.HR.EAWInfoList.GetEAWInfoListByWLO(wlo2.WloId)
          If Not resultCodes.Contains(info2.EmplCode) Then
            result.Add(info2.GetEmpInfo)
            resultCodes.Add(info2.EmplCode)
          End If
        Next
      Next
    Next
    Dim mEmpInfo As BO.HR.EMPInfo = Nothing
    ' ContainsCode fills mEmpInfo by reference. Contains and Remove on the record list use EMPInfo
    ' equality, and resultCodes is not consulted.
    If HR.EMPInfoList.ContainsCode(Helper.Context.velvatixContext.EmplCode, mEmpInfo) Then
      If PlusMe Then
        If Not result.Contains(mEmpInfo) Then result.Add(mEmpInfo)
      Else
        If result.Contains(mEmpInfo) Then result.Remove(mEmpInfo)
      End If
    End If

    Return result
  End Function
  Public Function MyBoss() As List(Of String)
    Dim arr = MyBossInfos()
    If arr.Count > 0 Then
      Return (From itm In arr Select itm.EmplCode).Distinct.ToList
    End If
    Return New List(Of String)
  End Function
  Public Function MyBossEmail() As String
    Dim arr = MyBossInfos()
    If arr.Count > 0 Then
      Return String.Join(";", (From itm In arr Select itm.Email).Distinct.ToArray)
    End If
    Return String.Empty
  End Function
  Public Function MyBossCellPhone() As String
    Dim arr = MyBossInfos()
    If arr.Count > 0 Then
      Return String.Join(";", (From itm In arr Select itm.CellPhone).Distinct.ToArray)
    End If
    Return String.Empty
  End Function
  Public Function MyBossInfos() As List(Of BO.HR.EMPInfo)
    Dim result As New List(Of HR.EMPInfo)
    Dim resultCodes As New List(Of String)
    Dim mWlo As String = String.Empty
    ' Only primary locations are searched, and the loop stops at the first one with a non-empty
    ' ParentWloId. If none has a parent, mWlo ends empty and the result stays empty.
    For Each wlo1 In MyWLOs(True)
      Dim l1 As BO.HR.WLOInfo = BO.HR.WLOInfoList.GetWLOInfo(wlo1)
      mWlo = l1.ParentWloId
      If Not String.IsNullOrEmpty(mWlo) Then Exit For
    Next
    If Not String.IsNullOrEmpty(mWlo) Then
      ' Only employees assigned to the parent location itself are returned, not those in its other
      ' children.
      For Each info1 As HR.EAWInfo In BO.HR.EAWInfoList.GetEAWInfoListByWLO(mWlo)
        If Not resultCodes.Contains(info1.EmplCode) Then
          result.Add(info1.GetEmpInfo)
          resultCodes.Add(info1.EmplCode)
        End If
      Next
    End If
    Return result
  End Function
  Public Function StaffOff(ByVal pEmpCode As String) As List(Of String)
    Dim result As New List(Of String)
    ' Unlike MyStaff, this has no admin shortcut and includes locations from concurrent
    ' assignments.
    Dim l = WorkingLocOfEmpl(pEmpCode)
    For Each wlo1 In l
      Dim l1 As BO.HR.WLOInfo = BO.HR.WLOInfoList.GetWLOInfo(wlo1)
      For Each info1 As HR.EAWInfo In BO.HR.EAWInfoList.GetEAWInfoListByWLO(l1.WloId)
        If Not result.Contains(info1.EmplCode) Then
          result.Add(info1.EmplCode)
        End If
      Next
      For Each wlo2 In l1.MyChildren
        For Each info2 As HR.EAWInfo In BO.HR.EAWInfoList.GetEAWInfoListByWLO(wlo2.WloId)
          If Not result.Contains(info2.EmplCode) Then
            result.Add(info2.EmplCode)
          End If
        Next
      Next
    Next
    ' The given employee is always excluded. The list holds each code once, so a single Remove is
    ' enough.
    If result.Contains(pEmpCode) Then result.Remove(pEmpCode)
    Return result
  End Function
  Public Function BossOf(ByVal pEmpCode As String) As List(Of String)
    Dim result As New List(Of String)
    Dim mWlo As String = String.Empty
    ' This follows the same first-parent rule as MyBossInfos, but for any employee and returning
    ' only codes.
    For Each wlo1 In WorkingLocOfEmpl(pEmpCode, True)
      Dim l1 As BO.HR.WLOInfo = BO.HR.WLOInfoList.GetWLOInfo(wlo1)
      mWlo = l1.ParentWloId
      If Not String.IsNullOrEmpty(mWlo) Then Exit For
    Next
    If Not String.IsNullOrEmpty(mWlo) Then
      For Each info1 As HR.EAWInfo In BO.HR.EAWInfoList.GetEAWInfoListByWLO(mWlo)
        If Not result.Contains(info1.EmplCode) Then
          result.Add(info1.EmplCode)
        End If
      Next
    End If
    Return result
  End Function
#End Region

  Public Function MyWLOs_WorkFlow(Optional PrimaryOnly As Boolean = False) As List(Of String)
    Dim wfAdmin = BO.WF.WFBDInfo.GetWFBDInfo.ImWFAdmin
    ' A workflow admin gets every location id, and PrimaryOnly is ignored on this path.
    If wfAdmin Then
      Return (From eml In HR.WLOInfoList.GetWLOInfoList Select eml.WloId).ToList
    End If
    Dim pEmplCode = Helper.Context.velvatixContext.EmplCode

    Return WorkingLocOfEmpl(pEmplCode, PrimaryOnly)
  End Function

End Module
