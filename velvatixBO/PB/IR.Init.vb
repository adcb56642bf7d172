Imports velvatix.Helper.Context

Namespace PB

Partial Public Class IR

    ''' <summary>An item of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' The BE code is read when the object is constructed, so the item stays tied to the entity
        ' that was current then, even if the context changes later.
        _DTB = velvatixContext.CurrentBECode
        ' Each text field starts as String.Empty rather than Nothing. _oldLongDescriptn starts
        ' equal to _longDescriptn, so both are empty.
        _ItemCodeFormat = String.Empty : _itemCode = String.Empty : _lookup = String.Empty : _descriptn = String.Empty : _longDescriptn = String.Empty : _oldLongDescriptn = String.Empty
        _unitStock = String.Empty : _unitSale = String.Empty : _wholeUnit = String.Empty : _wholeUnitSale = String.Empty : _allocMeth = String.Empty : _itemProc = String.Empty
        _suppCntrl = String.Empty : _custCntrl = String.Empty : _comments = String.Empty : _salesAcc = String.Empty : _purchAcc = String.Empty : _stFreq = String.Empty
        _altItemCode = String.Empty : _analI0 = String.Empty : _analI1 = String.Empty : _analI2 = String.Empty : _analI3 = String.Empty : _analI4 = String.Empty
        _analI5 = String.Empty : _analI6 = String.Empty : _analI7 = String.Empty : _analI8 = String.Empty : _analI9 = String.Empty : _commCode = String.Empty
        _assemblyLevel = String.Empty : _processComp = String.Empty : _sopExtDesc = String.Empty : _popExtDesc = String.Empty : _gliAccount1 = String.Empty : _gliAccount2 = String.Empty
        _gliAccount3 = String.Empty : _gliAccount4 = String.Empty : _gliAccount5 = String.Empty : _gliAccount6 = String.Empty : _gliAccount7 = String.Empty : _gliAccount8 = String.Empty
        ' _pickByXDate and _itemQuantity are text fields too, set empty like the rest, not to a
        ' number or date.
        _updPurchPrice = String.Empty : _setPurchPrice = String.Empty : _pickByXDate = String.Empty : _itemQuantity = String.Empty
    End Sub

End Class

End Namespace
