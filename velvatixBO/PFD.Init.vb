Partial Public Class PFD
    ''' <summary>Instances come from the factories: the current entity, no text left Nothing.</summary>
    Private Sub New()
        ' The entity code comes from the context at construction, so factories must run with the
        ' intended entity already current.
        _DTB = Context.velvatixContext.CurrentBECode
        ' Fields not listed here, such as the dates, document values and FormDataId, keep whatever
        ' their declarations give them.
        _pbfCode = "" : _reference = "" : _version = "" : _descriptn = "" : _status = "" : _data = "" : _cellNotes = ""
        _updatedBy = "" : _workStation = "" : _locked = "" : _dataFormat = "" : _rawData = ""
        _flag1 = "" : _flag2 = "" : _flag3 = "" : _flag4 = "" : _flag5 = ""
        _accntCode = "" : _clientCode = "" : _emplCode = "" : _assetCode = "" : _itemCode = "" : _location = ""
        _contractCode = "" : _partNo = "" : _barCode = "" : _serialNo = ""
        _ref1 = "" : _ref2 = "" : _ref3 = "" : _ref4 = "" : _ref5 = ""
    End Sub
End Class
