Imports System.Text.RegularExpressions
Imports velvatix.BO
Imports velvatix.Helper

''' <summary>
''' The add-in's screens by command shortcut (FindPart asks the module factories first, then this
''' one): dashboard, viewers, importers, then the business object the shortcut names ("DB",
''' "HR.EPH"; module namespaces first). Nothing for a name it does not know.
''' </summary>
Public NotInheritable Class UIPartFactory
    Private Shared ReadOnly _modules As String() = {"SO", "PO", "HR", "PCM", "RE", "FA", "CSM"}
    Private Shared _partTypes As List(Of Type)

    Private Sub New()
    End Sub

    Public Shared Function GetPart(name As String, args As velvatixCmdArgs) As UIPart
        If String.IsNullOrEmpty(name) Then Return Nothing
        If args Is Nothing Then args = New velvatixCmdArgs(name)
        Dim dt = TryCast(args._bo, DataTable)
        Select Case name.ToUpperInvariant
            Case "DDB", "DDBUI"
                Return New Gadget.DDBUI(args)
            Case "DGUI", "QDEX", "ANALYSERUI", "DTVIEWER", "MSG", "EXCEPTION"
                Dim caption = If(args.Caption <> "", args.Caption, If(TryCast(args._bo, RD_ParamsBag)?.RdCode, name))
                Return New UIPart(caption, args, Function() Viewable(args))
            Case "TIUI"
                Return New UIPart(args._ID, args, Function() dt, Function(p) String.Format(ResStr("{0} records of type {1} has been imported"),
                    RefDataImporter.Import(args._ID, dt, args.GetDictionary), args._ID), "Import")
            Case "UTE"
                Return New UIPart(args._ID, args, Function() dt, Function(p) String.Format(ResStr("{0} records has been imported"),
                    TBDInfo.Import(args._ID, dt, args.GetDictionary)), "Import")
            Case "JIUI"
                Return New UIPart(name, args, Function() LA.JI.Import(dt))
            Case "MIUI"
                Return New UIPart(name, args, Function() PI.MI.Import(dt))
            Case "ARJI", "ARJIUI"
                Return New UIPart(name, args, Function() RE.ARJI.Import(dt))
        End Select
        Return BOPart(Nothing, name, args)
    End Function

    ''' <summary>What a viewer shows of the command's object: a query's rows, a report's tables, a workbook's active sheet, else the object (table, text, exception) or the alert text.</summary>
    Private Shared Function Viewable(args As velvatixCmdArgs) As Object
        Dim bo = args._bo
        If TypeOf bo Is SQLBuilder.QD Then Return DirectCast(bo, SQLBuilder.QD).Extract()
        If TypeOf bo Is RD_ParamsBag Then Return DirectCast(bo, RD_ParamsBag).Data
        Dim xls = TryCast(bo, FlexCel.XlsAdapter.XlsFile)
        If xls IsNot Nothing Then
            Dim lastCol = Enumerable.Range(1, xls.RowCount).Select(Function(r) xls.ColFromIndex(r, xls.ColCountInRow(r))).DefaultIfEmpty(0).Max
            Return New ExcelReader(xls).ReadExcelRange(xls.ActiveSheet, 1, 1, lastCol, xls.RowCount, xls.SheetName)
        End If
        Return If(bo, args._AlertText)
    End Function

    ''' <summary>
    ''' The screen of the business-object class called name in module ns (Nothing: in any, module
    ''' ones first): the object passed or fetched by args._ID (a new one keyed by it where the class's
    ''' Exists finds none), else the class's list.
    ''' </summary>
    Friend Shared Function BOPart(ns As String, name As String, args As velvatixCmdArgs) As UIPart
        If String.IsNullOrEmpty(name) Then Return Nothing
        Dim t = FindPartType(ns, name)
        If t Is Nothing Then Return Nothing
        Dim sample = TryCast(BOFactory.CreateSampleObj(t.FullName), ICMSReferenceObject)
        If sample Is Nothing Then Return Nothing
        If args Is Nothing Then args = New velvatixCmdArgs(name)
        Dim id = If(args._ID, ""), given = args._bo
        Return New UIPart(ResStr(t.Name) & If(id = "", "", " " & id), args,
            Function()
                If t.IsInstanceOfType(given) Then Return given
                If id = "" Then Return sample.myQueryList
                Dim gen = TryCast(sample, IGenPartObject)
                If t.GetMethod("Exists", {GetType(String)}) IsNot Nothing Then Return BOFactory.CreateNewIfNotExists(t.FullName, id)
                Return If(gen IsNot Nothing, gen.GetBO(id), BOFactory.GetBO(t.FullName, id))
            End Function)
    End Function

    Private Shared Function FindPartType(ns As String, name As String) As Type
        If _partTypes Is Nothing Then
            Dim ts As Type()
            Try
                ts = GetType(BOFactory).Assembly.GetTypes
            Catch ex As Reflection.ReflectionTypeLoadException
                ts = ex.Types.Where(Function(x) x IsNot Nothing).ToArray
            End Try
            _partTypes = ts.Where(Function(x) x.IsPublic AndAlso Not x.IsAbstract AndAlso GetType(ICMSReferenceObject).IsAssignableFrom(x)).ToList
        End If
        Dim dot = name.LastIndexOf("."c)
        If dot > 0 Then ns = name.Substring(0, dot) : name = name.Substring(dot + 1)
        Dim moduleOf = Function(x As Type) Regex.Replace(If(x.Namespace, ""), "^velvatix\.BO\.?", "")
        Dim rank = Function(x As Type) As Integer
                       Dim i = Array.IndexOf(_modules, moduleOf(x))
                       Return If(i >= 0, i, _modules.Length + If(moduleOf(x) = "", 0, 1))
                   End Function
        Return _partTypes.Where(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase) AndAlso
                                    (ns Is Nothing OrElse moduleOf(x).Equals(ns, StringComparison.OrdinalIgnoreCase))).OrderBy(rank).FirstOrDefault
    End Function
End Class

''' <summary>Sales screens (velvatix.BO.SO). The add-in's SendCmd(shortcut…), Popup and Dialog ask only this factory, so other names go on to UIPartFactory.</summary>
Public NotInheritable Class SOUIPartFactory
    Public Shared Function GetPart(name As String, args As velvatixCmdArgs) As UIPart
        Return If(UIPartFactory.BOPart("SO", name, args), UIPartFactory.GetPart(name, args))
    End Function
End Class

Public NotInheritable Class POUIPartFactory
    Public Shared Function GetPart(name As String, args As velvatixCmdArgs) As UIPart
        Return UIPartFactory.BOPart("PO", name, args)
    End Function
End Class

''' <summary>HR screens; EPI imports payroll lines from the command's table and posts them.</summary>
Public NotInheritable Class HRUIPartFactory
    Public Shared Function GetPart(name As String, args As velvatixCmdArgs) As UIPart
        If String.Equals(name, "EPI", StringComparison.OrdinalIgnoreCase) Then
            Dim dt = If(args Is Nothing, Nothing, TryCast(args._bo, DataTable))
            Return New UIPart(name, args, Function() HR.EPRList.Import(dt),
                Function(p) String.Format(ResStr("{0}/{1} records has been imported"), p.Data.PostRevision, p.Data.Count), "Post")
        End If
        Return UIPartFactory.BOPart("HR", name, args)
    End Function
End Class

Public NotInheritable Class PCMUIPartFactory
    Public Shared Function GetPart(name As String, args As velvatixCmdArgs) As UIPart
        Return UIPartFactory.BOPart("PCM", name, args)
    End Function
End Class

Public NotInheritable Class REUIPartFactory
    Public Shared Function GetPart(name As String, args As velvatixCmdArgs) As UIPart
        Return UIPartFactory.BOPart("RE", name, args)
    End Function
End Class

Public NotInheritable Class FAUIPartFactory
    Public Shared Function GetPart(name As String, args As velvatixCmdArgs) As UIPart
        Return UIPartFactory.BOPart("FA", name, args)
    End Function
End Class

''' <summary>Customer-service screens (velvatix.BO.CSM).</summary>
Public NotInheritable Class CMUIPartFactory
    Public Shared Function GetPart(name As String, args As velvatixCmdArgs) As UIPart
        Return UIPartFactory.BOPart("CSM", name, args)
    End Function
End Class

''' <summary>A report to show: its template code and tables.</summary>
Public Class RD_ParamsBag
    Public Property RdCode As String = String.Empty
    Public Property Data As New List(Of DataTable)
End Class

Namespace Gadget
    ''' <summary>A dashboard (the one passed, else the one the command names): its settings and parameters, saved with it.</summary>
    Public Class DDBUI
        Inherits UIPart
        Public Sub New(args As velvatixCmdArgs)
            MyBase.New(ResStr("Dashboard") & " " & args.GetDefaultParameter, args,
                       Function() If(TryCast(args._bo, velvatix.BO.Gadget.DDB), velvatix.BO.Gadget.DDB.GetDashboard(args)))
        End Sub
    End Class
End Namespace
