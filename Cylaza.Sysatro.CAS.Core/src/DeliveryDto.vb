''' <summary>
''' Extends DTO with the flat fields of one delivery record, identified by values such as DRC_SLNO,
''' PT_NO and IP_NO. Apart from three DateTime values, every field is a String, including the DRN_
''' fields, so nothing in this type checks that they hold numbers.
''' </summary>
Public Class DeliveryDto
    Inherits DTO
    ''' <summary>
    ''' No property has an initializer, so strings start as Nothing, unlike DeathEntryDto's empty
    ''' strings. Check for Nothing before calling string methods.
    ''' </summary>
    Public Property DRC_SLNO As String
    Public Property PT_NO As String
    Public Property IP_NO As String
    Public Property DO_CODE As String
    ''' <summary>
    ''' Until assigned, each of the three DateTime properties holds DateTime.MinValue.
    ''' </summary>
    Public Property DRD_DATE As DateTime
    Public Property DRC_DELTYPE As String
    Public Property DRC_ABNORMALTYPE As String
    Public Property DRD_DELIVERYDATE As DateTime
    Public Property DRN_GRAVIDA As String
    Public Property DRN_PARA As String
    Public Property DRN_HB As String
    Public Property DRN_TERMINWEEKS As String
    Public Property DRD_EDD As DateTime
    Public Property DRC_DELIVERYNOTES As String
    ''' <summary>
    ''' Hour and minute come as three separate string pairs; combining a pair into one value is left
    ''' to the caller.
    ''' </summary>
    Public Property DRN_FIRSTHOUR As String
    Public Property DRN_FIRSTMIN As String
    Public Property DRN_SECHOUR As String
    Public Property DRN_SECMIN As String
    Public Property DRN_THIRDHOUR As String
    Public Property DRN_THIRDMIN As String
    Public Property DRN_PLACENTAWT As String
    Public Property DRC_PLACENTAUNIT As String
    Public Property DRN_CORDLENGTH As String
    Public Property DRC_BLOODLOSS As String
    Public Property DRC_ANESTHTYPE As String
    Public Property DRC_BABYSEX As String
    Public Property DRN_BABYWT As String
    Public Property DRN_BABYHT As String
    Public Property DRC_PDDOCODE As String
    Public Property DRC_ALIVE As String
    Public Property DRC_STILLBIRTH As String
    Public Property DRC_IUD As String
    Public Property DRN_APGARONE As String
    Public Property DRN_APGARFIVE As String
    Public Property DRN_CONDUCTEDDOCODE As String
    Public Property DRC_UNIT As String
    Public Property DRC_COMPLICATION As String
    Public Property DRC_ANESDOCODE As String


End Class
