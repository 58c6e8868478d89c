' Holds eleven values as plain get/set properties, every one of them typed String, including the
' date and amount fields. With no constructor, each property starts as Nothing, so callers have to
' assign it or test for Nothing before calling methods on it. NotInheritable stops any class from
' deriving from it.
Option Strict On
Option Explicit On

Public NotInheritable Class RecpcollectionProDto

 Private _rpnSl As String
 Public Property rpnSl() As String
     Get
         Return _rpnSl
     End Get
     Set(ByVal value As String)
         _rpnSl = value
     End Set
 End Property

 Private _SerialNo As String
 Public Property SerialNo() As String
     Get
         Return _SerialNo
     End Get
     Set(ByVal value As String)
         _SerialNo = value
     End Set
 End Property

 Private _pcCode As String
 Public Property pcCode() As String
     Get
         Return _pcCode
     End Get
     Set(ByVal value As String)
         _pcCode = value
     End Set
 End Property

 Private _SerialCode As String
 Public Property SerialCode() As String
     Get
         Return _SerialCode
     End Get
     Set(ByVal value As String)
         _SerialCode = value
     End Set
 End Property

 ''' <summary>
 ''' BillDate1, BillDate2 and strBilldate are three independent strings; no code here parses them or
 ''' keeps them consistent with one another.
 ''' </summary>
 Private _BillDate1 As String
 Public Property BillDate1() As String
     Get
         Return _BillDate1
     End Get
     Set(ByVal value As String)
         _BillDate1 = value
     End Set
 End Property

 Private _BillDate2 As String
 Public Property BillDate2() As String
     Get
         Return _BillDate2
     End Get
     Set(ByVal value As String)
         _BillDate2 = value
     End Set
 End Property

 Private _BmNo As String
 Public Property BmNo() As String
     Get
         Return _BmNo
     End Get
     Set(ByVal value As String)
         _BmNo = value
     End Set
 End Property

 Private _strBilldate As String
 Public Property strBilldate() As String
     Get
         Return _strBilldate
     End Get
     Set(ByVal value As String)
         _strBilldate = value
     End Set
 End Property

 Private _pdCode As String
 Public Property pdCode() As String
     Get
         Return _pdCode
     End Get
     Set(ByVal value As String)
         _pdCode = value
     End Set
 End Property

 ''' <summary>
 ''' recAmount and balanceTemp are text, so with "10" and "5", recAmount + balanceTemp gives "105",
 ''' not 15; convert each value to a number before adding.
 ''' </summary>
 Private _recAmount As String
 Public Property recAmount() As String
     Get
         Return _recAmount
     End Get
     Set(ByVal value As String)
         _recAmount = value
     End Set
 End Property

 Private _balanceTemp As String
 Public Property balanceTemp() As String
     Get
         Return _balanceTemp
     End Get
     Set(ByVal value As String)
         _balanceTemp = value
     End Set
 End Property

End Class
