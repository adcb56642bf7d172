Imports Csla.Data
Imports velvatix.Helper

Partial Public Class HierarchyInfo

    ''' <summary>One row of velvatix_HIERARCHY, trailing blanks removed.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' The ids are read as integers but kept as text. CompareTo therefore orders them as
        ' strings, so "10" comes before "9".
        _hId = dr.GetInt32("H_ID").ToString
        _parentId = dr.GetInt32("PARENT_ID").ToString
        _hCode = dr.GetString("H_CODE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _dataType = dr.GetString("DATA_TYPE").TrimEnd
        _dataId = dr.GetString("DATA_ID").TrimEnd
        _filterRule = dr.GetString("FILTER_RULE").TrimEnd
        _hType = dr.GetString("H_TYPE").TrimEnd
        _hNc0 = dr.GetString("H_NC0").TrimEnd
        _hNc1 = dr.GetString("H_NC1").TrimEnd
        _hNc2 = dr.GetString("H_NC2").TrimEnd
        _hNc3 = dr.GetString("H_NC3").TrimEnd
        _hNc4 = dr.GetString("H_NC4").TrimEnd
        _hNc5 = dr.GetString("H_NC5").TrimEnd
        _hNc6 = dr.GetString("H_NC6").TrimEnd
        _hNc7 = dr.GetString("H_NC7").TrimEnd
        _hNc8 = dr.GetString("H_NC8").TrimEnd
        _hNc9 = dr.GetString("H_NC9").TrimEnd
        _value1 = dr.GetDecimal("VALUE_1")
        _value2 = dr.GetDecimal("VALUE_2")
        _value3 = dr.GetDecimal("VALUE_3")
        _value4 = dr.GetDecimal("VALUE_4")
        _value5 = dr.GetDecimal("VALUE_5")
        ' UPDATED is read as an integer and handed to SmartDate as an Object.
        _updated = New SmartDate(CObj(dr.GetInt32("UPDATED")))
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
    End Sub

    ''' <summary>
    ''' EmptyHierarchyInfo uses this constructor for placeholders. Nothing is set here, so every
    ''' string field stays Nothing until _hId is assigned.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
