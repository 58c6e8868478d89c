' Passes blood bank requests from callers through to the data layer without changing them. Each
' method creates a fresh BloodBankDAL and returns whatever the matching data-layer call returns:
' DataTables for lookups and searches, Booleans for saves, and Integer, Long or String values for
' counts, codes and next numbers. The class keeps no fields, so no state is shared between calls,
' and the only order it imposes is the order of positional arguments. Methods wrapped in Try catch
' any exception and throw a new plain Exception that keeps only the message. Methods without Try
' let the data layer's exception through with its original type. A few methods reorder or rename
' arguments on the way down, and those are noted where they happen.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
''' <summary>
''' The class has no fields. Nothing set by one call carries over to the next, and callers can
''' create an instance per use or keep one without any difference in behaviour.
''' </summary>
Public Class BloodBankBLL
    ''' <summary>
    ''' Both filters are optional and are forwarded unchanged and in the same order. A call with no
    ''' arguments passes the two declared defaults straight to the lookup.
    ''' </summary>
    Public Function GetBloodGroups(Optional ByVal sWord As String = "", Optional ByVal Bg_code As String = "") As DataTable
        ' A new data-layer object is created on every call and dropped when the method returns;
        ' none is cached on the class. The same pattern repeats in every method below.
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodGroups(sWord, Bg_code)
    End Function

    ''' <summary>
    ''' editCode is typed Integer here, while the donor insert takes its editCode as a String.
    ''' Callers must match each method's own signature, because the value goes to the data layer
    ''' without conversion.
    ''' </summary>
    Public Function InsertBloodBankCampDetails(ByVal _BloodBankCampDto As BloodBankCampDto, ByVal editCode As Integer, Optional ByVal MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.InsertBloodBankCampDetails(_BloodBankCampDto, editCode, MHCODE)
    End Function

    ''' <summary>
    ''' The four criteria are all Strings and are forwarded in the order they are declared. Swapping
    ''' two of them in a positional call compiles without warning, so named arguments are the safer
    ''' way to call this.
    ''' </summary>
    Public Function GetRegisteredCamps(Optional ByVal campid As String = "", Optional ByVal campname As String = "", Optional ByVal campplace As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetRegisteredCamps(campid, campname, campplace, MHCODE)
    End Function
    ''' <summary>
    ''' The free-text filter comes before MHCODE, which is the same ordering used by most of the
    ''' lookup methods in this class.
    ''' </summary>
    Public Function GetCamps(Optional ByVal sfilter As String = "", Optional ByVal MHCODE As String = "") As DataTable

        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetCamps(sfilter, MHCODE)
    End Function

    ''' <summary>
    ''' The donor record and its list of questionnaire answers are handed over in a single call. The
    ''' questionnaire list is passed by reference, so the data layer works with the caller's own
    ''' list object.
    ''' </summary>
    Public Function InsertBloodBankDonors(ByVal _BloodBankDonorDto As BloodBankDonorDto, ByVal editCode As String, ByVal ListofQuestionnair As List(Of BloodBankDonorQuestionnaire), Optional ByVal MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.InsertBloodBankDonors(_BloodBankDonorDto, editCode, ListofQuestionnair, MHCODE)
    End Function
    ''' <summary>
    ''' Takes no filter, so every call asks the data layer for the same lookup.
    ''' </summary>
    Public Function GetBloodDonorTypes() As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodDonorTypes()
    End Function
    ''' <summary>
    ''' Seven optional String criteria are forwarded positionally in declaration order, with MHCODE
    ''' last. An omitted criterion arrives as its declared default.
    ''' </summary>
    Public Function GetRegisteredDonors(Optional ByVal Dtype As String = "", Optional ByVal Did As String = "", Optional ByVal Dname As String = "", Optional ByVal Camp As String = "", Optional ByVal Address As String = "", Optional ByVal Mobile As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetRegisteredDonors(Dtype, Did, Dname, Camp, Address, Mobile, MHCODE)
    End Function

    ''' <summary>
    ''' DonorID is required and MHCODE is optional. Both are passed through as given, with no
    ''' trimming or validation here.
    ''' </summary>
    Public Function GetDonorDetailsWithID(ByVal DonorID As String, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetDonorDetailsWithID(DonorID, MHCODE)
    End Function
    ''' <summary>
    ''' This parameterless version and the String-filter version further down share one name. VB
    ''' picks between them by argument count, so calling with one argument reaches the filtered
    ''' data-layer method.
    ''' </summary>
    Public Function GetBloodComponents() As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodComponents()
    End Function
    Public Function GetBloodInfections() As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodInfections()
    End Function
    ''' <summary>
    ''' BstCode is required and is the only value passed to the master lookup.
    ''' </summary>
    Public Function GetBloodInfectionsFrmMaster(ByVal BstCode As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodInfectionsFrmMaster(BstCode)
    End Function
    ''' <summary>
    ''' sfilter is required, while the donor type and hospital code are optional. They are forwarded
    ''' in this same order.
    ''' </summary>
    Public Function GetDonors(ByVal sfilter As String, Optional ByVal Dtype As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetDonors(sfilter, Dtype, MHCODE)
    End Function
    ''' <summary>
    ''' Takes no parameters and returns the data layer's table directly.
    ''' </summary>
    Public Function GetBloodBackFrontTypes() As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodBackFrontTypes()
    End Function
    ''' <summary>
    ''' The filter string is forwarded as-is. No hospital code is accepted, so this lookup cannot be
    ''' narrowed by MHCODE from this layer.
    ''' </summary>
    Public Function GetLabTechnicians(ByVal sfilter As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetLabTechnicians(sfilter)
    End Function
    ''' <summary>
    ''' Same shape as the general technician lookup above but reaches a separate data-layer method.
    ''' Callers pick between them by name, not by a flag.
    ''' </summary>
    Public Function GetBBMarkedLabTechnicians(ByVal sfilter As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBBMarkedLabTechnicians(sfilter)
    End Function
    ''' <summary>
    ''' Takes a single filter and no hospital code, and passes it straight through.
    ''' </summary>
    Public Function GetDoctors(ByVal sfilter As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetDoctors(sfilter)
    End Function
    ''' <summary>
    ''' The single filter is forwarded unchanged to the data-layer method of the same name.
    ''' </summary>
    Public Function Bbank_RName(ByVal sfilter As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.Bbank_RName(sfilter)
    End Function
    ''' <summary>
    ''' Single-filter pass-through. The list variant below reaches a different data-layer method
    ''' with the same kind of argument.
    ''' </summary>
    Public Function Bbank_Nurse(ByVal sfilter As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.Bbank_Nurse(sfilter)
    End Function
    ''' <summary>
    ''' Same argument shape as Bbank_Nurse but a separate data-layer call. Choosing between the two
    ''' is the caller's responsibility.
    ''' </summary>
    Public Function Bbank_NurseList(ByVal sfilter As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.Bbank_NurseList(sfilter)
    End Function
    ''' <summary>
    ''' Single-filter pass-through to the data-layer method of the same name.
    ''' </summary>
    Public Function Bbank_Dose(ByVal sfilter As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.Bbank_Dose(sfilter)
    End Function
    ''' <summary>
    ''' editCode is an Integer here, matching the camp insert. The Boolean from the data layer is
    ''' returned without further checks.
    ''' </summary>
    Public Function InsertScreeningTestInfo(ByVal _BloodBankScreeningTestDto As BloodBankScreeningTestDto, ByVal editCode As Integer, Optional ByVal MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.InsertScreeningTestInfo(_BloodBankScreeningTestDto, editCode, MHCODE)
    End Function
    ''' <summary>
    ''' Parameterless lookup, so each call asks for the same data; no caching happens at this layer.
    ''' </summary>
    Public Function GetHemoUpperLowerLimit() As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetHemoUpperLowerLimit()
    End Function

    ''' <summary>
    ''' Nine optional String filters are forwarded positionally with MHCODE last. Because they share
    ''' one type, a misplaced argument is not caught at compile time.
    ''' </summary>
    Public Function GetScreenedInfo(Optional ByVal Dtype As String = "", Optional ByVal Did As String = "", Optional ByVal Dname As String = "", Optional ByVal BFtypes As String = "", Optional ByVal Diagonise As String = "", Optional ByVal LabTech As String = "", Optional ByVal RecStatus As String = "", Optional ByVal BleedingApproval As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetScreenedInfo(Dtype, Did, Dname, BFtypes, Diagonise, LabTech, RecStatus, BleedingApproval, MHCODE)
    End Function

    ''' <summary>
    ''' ScreenID is an Integer, unlike most identifiers in this class which are Strings. A String
    ''' caller must convert it before the call.
    ''' </summary>
    Public Function GetScreenedDetailsWithID(ByVal ScreenID As Integer, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetScreenedDetailsWithID(ScreenID, MHCODE)
    End Function
    ''' <summary>
    ''' The first three values are required. The mode, remarks and reason are optional and follow
    ''' MHCODE, so a positional call that supplies a reason must also supply every argument before
    ''' it.
    ''' </summary>
    Public Function UpdateScreeningtTestDoctorApproval(ByVal ScreeningCode As String, ByVal StatusToUpdate As String, ByVal ApprovedDoctor As String, Optional ByVal MHCODE As String = "", Optional ByVal sMode As String = "", Optional ByVal sRemarks As String = "", Optional ByVal sReason As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.UpdateScreeningtTestDoctorApproval(ScreeningCode, StatusToUpdate, ApprovedDoctor, MHCODE, sMode, sRemarks, sReason)
    End Function

    ''' <summary>
    ''' Only the hospital code narrows this lookup. It is optional and forwarded as given.
    ''' </summary>
    Public Function GetBloodBankDoctors(Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodBankDoctors(MHCODE)
    End Function
    ''' <summary>
    ''' The bleeding record and the reagent consumption record are passed together in one call, with
    ''' editCode between them as an Integer.
    ''' </summary>
    Public Function InsertBleedingInfo(ByVal _BloodBankBleedingInfoDto As BloodBankBleedingInfoDto, ByVal editCode As Integer, ByVal _ReagentItemConsumptionDto As ReagentConsumptionDto, Optional ByVal MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.InsertBleedingInfo(_BloodBankBleedingInfoDto, editCode, _ReagentItemConsumptionDto, MHCODE)
    End Function
    ''' <summary>
    ''' The Boolean flag comes first and is followed by ten String filters. A positional call such
    ''' as (True, "", "", "O") places the third String into BloodGroup, so counting positions
    ''' matters.
    ''' </summary>
    Public Function GetBleededDonorsDetails(Optional ByVal LoadingforEditing As Boolean = False, Optional ByVal Dtype As String = "", Optional ByVal Did As String = "", Optional ByVal Dname As String = "", Optional ByVal BloodGroup As String = "", Optional ByVal BleedingRefernceCode As String = "", Optional ByVal WholeBloodBagNo As String = "", Optional ByVal BloodVolumeInBag As String = "", Optional ByVal BleedingApprovedDoctor As String = "", Optional ByVal LabTechnican As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBleededDonorsDetails(LoadingforEditing, Dtype, Did, Dname, BloodGroup, BleedingRefernceCode, WholeBloodBagNo, BloodVolumeInBag, BleedingApprovedDoctor, LabTechnican, MHCODE)
    End Function
    ''' <summary>
    ''' The result is typed Integer. Whatever the data layer returns is handed back as that Integer
    ''' without adjustment.
    ''' </summary>
    Public Function GetWholeBloodExpiryDateDays(ByVal BloodGroupForRh As String, Optional ByVal MHCODE As String = "") As Integer
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetWholeBloodExpiryDateDays(BloodGroupForRh, MHCODE)
    End Function
    ''' <summary>
    ''' Returns the next number as a String straight from the data layer. Nothing is reserved or
    ''' incremented at this layer, so two callers can receive the same value.
    ''' </summary>
    Public Function GetNextWholeBloodBagNo(Optional ByVal MHCODE As String = "") As String
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetNextWholeBloodBagNo(MHCODE)
    End Function
    ''' <summary>
    ''' This overload is chosen when a filter string is supplied, and the parameterless version
    ''' above is chosen otherwise.
    ''' </summary>
    Public Function GetBloodComponents(ByVal sfilter As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodComponents(sfilter)
    End Function
    ''' <summary>
    ''' componetcode is optional and is forwarded under the data layer's own second parameter
    ''' position.
    ''' </summary>
    Public Function GetRBCTypes(ByVal sfilter As String, Optional ByVal componetcode As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetRBCTypes(sfilter, componetcode)
    End Function

    ''' <summary>
    ''' Like the whole-blood bag number, the String comes back unchanged and is only a read of the
    ''' next number.
    ''' </summary>
    Public Function GetNextComponentBloodBagNo(Optional ByVal MHCODE As String = "") As String
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetNextComponentBloodBagNo(MHCODE)
    End Function
    ''' <summary>
    ''' No As clause, so under VB rules the method returns Object and callers must convert the
    ''' result themselves. Category defaults to "NS", and both Boolean switches default to False.
    ''' </summary>
    Public Function InsertBloodComponentsSeperated(ByVal _BloodBankComponentSeperationHEADERDto As BloodBankComponentSeperationHEADERDto, ByVal editCode As String, Optional ByVal Category As String = "NS", Optional ByVal AddMasterID As Boolean = False,
                                                   Optional ByVal MasterID As String = "", Optional ByVal MasterBag As String = "", Optional ByVal SeperationFinished As Boolean = False,
                                                   Optional MHCODE As String = "")
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Dim dt As New DataTable
            ' All eight arguments are forwarded in declaration order, and the result is returned
            ' as the data layer produced it.
            Return _BloodBankDAL.InsertBloodComponentsSeperated(_BloodBankComponentSeperationHEADERDto, editCode, Category, AddMasterID, MasterID, MasterBag, SeperationFinished, MHCODE)
        Catch ex As Exception
            ' A new Exception is built from the message alone. The original exception type, stack
            ' trace and inner exception are not attached, and the same wrapping is used by every
            ' Try block in this class.
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Eight optional String filters are forwarded in declaration order, with MHCODE last.
    ''' </summary>
    Public Function GetComponentWiseDetails(Optional ByVal ProcessCode As String = "", Optional ByVal BleedCode As String = "", Optional ByVal BloodGroup As String = "", Optional ByVal WholeBloodBagNo As String = "", Optional ByVal Component As String = "", Optional ByVal ComponentBloodBagNo As String = "", Optional ByVal LabTechnican As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetComponentWiseDetails(ProcessCode, BleedCode, BloodGroup, WholeBloodBagNo, Component, ComponentBloodBagNo, LabTechnican, MHCODE)
    End Function
    ''' <summary>
    ''' checkingCode is required. The Boolean switch defaults to False and sits between the code and
    ''' MHCODE in the forwarded call.
    ''' </summary>
    Public Function GetBloodComponentHeaderInfo(ByVal checkingCode As String, Optional ByVal ForWholeBloodBagSeperation As Boolean = False, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodComponentHeaderInfo(checkingCode, ForWholeBloodBagSeperation, MHCODE)
    End Function

    ''' <summary>
    ''' Unlike most methods here, MHCODE is the second argument and compCode comes after it, which
    ''' matches the data-layer order.
    ''' </summary>
    Public Function GetBloodComponentSubDetailsInfo(ByVal HeaderCode As String, Optional ByVal MHCODE As String = "", Optional ByVal compCode As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBloodComponentSubDetailsInfo(HeaderCode, MHCODE, compCode)
    End Function
    ''' <summary>
    ''' MHCODE is required in this method and is followed by an optional brcode. The String result
    ''' from the data layer is returned as-is.
    ''' </summary>
    Public Function InsertBloodRequisition(ByVal _BloodBankBloodRequestDto As BloodBankBloodRequestDto, ByVal editCode As String, ByVal MHCODE As String, Optional brcode As String = "") As String
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.InsertBloodRequisition(_BloodBankBloodRequestDto, editCode, MHCODE, brcode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Has no As clause, so the return type is Object. It accepts only the request number, with no
    ''' hospital code.
    ''' </summary>
    Public Function DeleteBloodRequestion(ByVal reqno As String)
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.DeleteBloodRequestion(reqno)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Both the request code and the hospital code are required.
    ''' </summary>
    Public Function GetBloodRequestsDetl(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodRequestsDetl(RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Takes the same two required arguments as the detail lookup above but reaches a different
    ''' data-layer method.
    ''' </summary>
    Public Function GetBloodrequestforEdit(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodrequestforEdit(RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Both arguments are optional. The data layer receives whatever defaults apply when a caller
    ''' omits them.
    ''' </summary>
    Public Function GetBloodRequests(Optional ByVal RequestCode As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodRequests(RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Function GetRequestedBloodComponents(ByVal sWord As String, Optional ByVal RequestCode As String = "", Optional ByVal ComponentRight As String = "", Optional ByVal RightStatus As String = "", Optional ByVal MHCODE As String = "") As DataTable

        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetRequestedBloodComponents(sWord, RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Function GetComponentBloodBagNos(ByVal sWord As String, ByVal ComponentCode As String, ByVal TypeCode As String, Optional ByVal BloodGroup As String = "", Optional ByVal CrossMatchRights As String = "", Optional ByVal ComponentRight As String = "", Optional ByVal RightStatus As String = "", Optional ByVal MHCODE As String = "", Optional ByVal RequestCode As String = "", Optional ByVal assignedComponent As String = "", Optional ByVal RackRequiredOrNot As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetComponentBloodBagNos(sWord, ComponentCode, TypeCode, BloodGroup, CrossMatchRights, ComponentRight, MHCODE, RightStatus, RequestCode, assignedComponent, RackRequiredOrNot)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns an Integer. The three codes are required, and MHCODE is optional and forwarded last.
    ''' </summary>
    Public Function GetMaxPintNo(ByVal ComponentCode As String, ByVal TypeCode As String, ByVal RequestCode As String, Optional ByVal MHCODE As String = "") As Integer

        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetMaxPintNo(ComponentCode, TypeCode, RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' editCode is a String in this insert. Any failure reaches the caller as a plain Exception
    ''' with only the message.
    ''' </summary>
    Public Function InsertCrossMatchEntry(ByVal _BloodBankCrossMatchEntryDto As BloodBankCrossMatchEntryDto, ByVal editCode As String, Optional ByVal MHCODE As String = "") As Boolean
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Dim dt As New DataTable
            Return _BloodBankDAL.InsertCrossMatchEntry(_BloodBankCrossMatchEntryDto, editCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Both arguments are optional and are forwarded in the same order to the matching data-layer
    ''' method.
    ''' </summary>
    Public Function GetCrossMatchedComponents(Optional ByVal RequestCode As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetCrossMatchedComponents(RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same argument shape as the cross-matched component lookup above but returns a separate list.
    ''' </summary>
    Public Function GetListOfCrossMatchedBags(Optional ByVal RequestCode As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetListOfCrossMatchedBags(RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' The status DTO and the hospital code are the only inputs, and the Boolean result is returned
    ''' unchanged.
    ''' </summary>
    Public Function UpdateCrossMatchedBagStatus(ByVal _BloodBankCrossMatchedBagsStatusDto As BloodBankCrossMatchedBagsStatusDto, Optional ByVal MHCODE As String = "") As Boolean
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.UpdateCrossMatchedBagStatus(_BloodBankCrossMatchedBagsStatusDto, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' oprtr defaults to the text " = " including its surrounding spaces and is forwarded exactly
    ''' as given. For example, a call with no arguments sends " = ", six empty-string defaults and
    ''' ExpiredOnly = False.
    ''' </summary>
    Public Function GetStockedBloodBags(Optional ByVal oprtr As String = " = ", Optional ByVal BleedingID As String = "", Optional ByVal BagNo As String = "",
                                        Optional ByVal Component As String = "", Optional ByVal BloodVolume As String = "", Optional ByVal AdditionalInfo As String = "",
                                        Optional ByVal ExpiredOnly As Boolean = False, Optional MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetStockedBloodBags(oprtr, BleedingID, BagNo, Component, BloodVolume, AdditionalInfo, ExpiredOnly, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The bag number is required and is forwarded untrimmed. This differs from the status update
    ''' below, which trims its bleeding IDs.
    ''' </summary>
    Public Function GetSelectedBagDetails(ByVal BagNO As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetSelectedBagDetails(BagNO, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' BleedingIDS is trimmed before it is forwarded, so leading and trailing spaces never reach
    ''' the data layer. An explicit Nothing makes Trim throw inside the Try, and that error comes
    ''' back as a plain Exception.
    ''' </summary>
    Public Function UpdateDamageUnusefulExpiredStatus(ByVal BagNo As String, ByVal BagStatus As String, ByVal StatusRemarks As String, Optional ByVal BleedingIDS As String = "", Optional MHCODE As String = "") As Boolean
        Try
            Dim _BloodBankDAL As New BloodBankDAL()

            Return _BloodBankDAL.UpdateDamageUnusefulExpiredStatus(BagNo, BagStatus, StatusRemarks, BleedingIDS.Trim, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The public name ends in ForHomePage, while the data-layer method ends in ForHome. The same
    ''' renaming applies to all the home-page counters below.
    ''' </summary>
    Public Function GetBloodGroupBagCountForHomePage(Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodGroupBagCountForHome(MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' An optional blood group narrows the component counts, and it is forwarded before MHCODE.
    ''' </summary>
    Public Function GetBloodComponentCountForHomePage(Optional ByVal Bgroup As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodComponentCountForHome(Bgroup, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataTable, while several of the other home-page counters return a single Long.
    ''' </summary>
    Public Function GetDonorCountForHomePage(Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetDonorCountForHome(MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The result is typed Long and is returned straight from the data layer.
    ''' </summary>
    Public Function GetCampCountForHomePage(Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetCampCountForHome(MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetNextCampInfoForHomePage(Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetNextCampInfoForHome(MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' A date literal with only a time part equals Date.MinValue, so an omitted SrchDT sends that
    ''' minimum value to the data layer rather than the current day.
    ''' </summary>
    Public Function GetDonorCountTODAYForHomePage(Optional ByVal SrchDT As DateTime = #12:00:00 AM#, Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetDonorCountTODAYForHome(SrchDT, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same Date.MinValue default for SrchDT as the donor count. Callers wanting a
    ''' specific day must pass it explicitly.
    ''' </summary>
    Public Function GetScreenedTODAYForHomePage(Optional ByVal SrchDT As DateTime = #12:00:00 AM#, Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetScreenedTODAYForHome(SrchDT, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Takes the same date and hospital arguments and returns a Long count for bleedings.
    ''' </summary>
    Public Function GetBleededTODAYForHomePage(Optional ByVal SrchDT As DateTime = #12:00:00 AM#, Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBleededTODAYForHome(SrchDT, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Unlike its neighbours, this counter takes no date argument. The day it counts is decided
    ''' entirely by the data layer.
    ''' </summary>
    Public Function GetSeperatedBagsCountTODAYForHomePage(Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetSeperatedBagsCountTODAYForHome(MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' SrchDT defaults to Date.MinValue, and the value is forwarded before MHCODE.
    ''' </summary>
    Public Function GetBloodRequestCountTODAYForHomePage(Optional ByVal SrchDT As DateTime = #12:00:00 AM#, Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodRequestCountTODAYForHome(SrchDT, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as the other daily counters: an optional date, an optional hospital
    ''' code and a Long result.
    ''' </summary>
    Public Function GetCrossMatchCountTODAYForHomePage(Optional ByVal SrchDT As DateTime = #12:00:00 AM#, Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetCrossMatchCountTODAYForHome(SrchDT, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the other daily counters, here for blood issues.
    ''' </summary>
    Public Function GetBloodIssueCountTODAYForHomePage(Optional ByVal SrchDT As DateTime = #12:00:00 AM#, Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodIssueCountTODAYForHome(SrchDT, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as the other daily counters, here for pending items.
    ''' </summary>
    Public Function GetPendingCountTODAYForHomePage(Optional ByVal SrchDT As DateTime = #12:00:00 AM#, Optional ByVal MHCODE As String = "") As Long
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetPendingCountTODAYForHome(SrchDT, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' DonorID is required. This and the three history methods below share one signature and differ
    ''' only in which data-layer call they reach.
    ''' </summary>
    Public Function DonorReplacementHistory(ByVal DonorID As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.DonorReplacementHistory(DonorID, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same arguments as the replacement history, forwarded to the screening history query.
    ''' </summary>
    Public Function DonorScreenedHistory(ByVal DonorID As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.DonorScreenedHistory(DonorID, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same arguments again, forwarded to the bleeding history query.
    ''' </summary>
    Public Function DonorBleededHistory(ByVal DonorID As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.DonorBleededHistory(DonorID, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataTable rather than a single value. Any limiting to the last entry happens in
    ''' the data layer.
    ''' </summary>
    Public Function DonorLastRejection(ByVal DonorID As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.DonorLastRejection(DonorID, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The filter is required and MHCODE is optional, forwarded in that order.
    ''' </summary>
    Public Function GetBloodBankRacks(ByVal sfilter As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodBankRacks(sfilter, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Parameterless lookup wrapped in the same Try and rethrow used by the methods around it.
    ''' </summary>
    Public Function GetBloodCrossMatchParameters() As DataTable

        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetBloodCrossMatchParameters()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' sWord is required and is forwarded together with the optional hospital code.
    ''' </summary>
    Public Function BloodBankBagSupplers(ByVal sWord As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.BloodBankBagSupplers(sWord, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' EntryDate defaults to Date.MinValue, like the date defaults on the home-page counters. An
    ''' omitted date still reaches the data layer as a real value, not Nothing.
    ''' </summary>
    Public Function RetrieveBulkStocks(Optional ByVal StockID As String = "", Optional ByVal EntryDate As Date = #12:00:00 AM#, Optional ByVal LabTech As String = "", Optional ByVal Supplier As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.RetrieveBulkStocks(StockID, EntryDate, LabTech, Supplier, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' StockID is required here, while the bulk stock list above treats it as optional.
    ''' </summary>
    Public Function RetriveBulkStockDetailsOfBags(ByVal StockID As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.RetriveBulkStockDetailsOfBags(StockID, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


#Region "RE-SCREENING message in Main page"

    ''' <summary>
    ''' Takes only the optional hospital code and returns the data layer's table.
    ''' </summary>
    Public Function BagsExpiryInfo(Optional MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.BagsExpiryInfo(MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Three required Strings are followed by eight optional ones, all forwarded positionally.
    ''' Naming the optional arguments avoids shifting bagno into segmentno and so on.
    ''' </summary>
    Public Function RePendingScreeingBags(ByVal RackID As String, ByVal Category As String, ByVal Sword As String, Optional MHCODE As String = "",
                                          Optional bagno As String = "", Optional segmentno As String = "", Optional lotno As String = "", Optional bloodgroup As String = "",
                                          Optional component As String = "", Optional bloodVol As String = "", Optional rackName As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.RePendingScreeingBags(RackID, Category, Sword, MHCODE, bagno, segmentno, lotno, bloodgroup, component, bloodVol, rackName)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' editCode is a String here, while the hold method near the end of the class takes the same
    ''' DTO type with an Integer editCode.
    ''' </summary>
    Public Function InsertReScreeningInfo(ByVal _BloodBankReScreeningDto As BloodBankReScreeningDto, ByVal editCode As String, Optional MHCODE As String = "") As Boolean
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.InsertReScreeningInfo(_BloodBankReScreeningDto, editCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region


    ''' <summary>
    ''' The bag number is required and is passed unchanged.
    ''' </summary>
    Public Function LastbagSummary(ByVal Bagno As String, Optional MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.LastbagSummary(Bagno, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Both arguments are optional and go straight to the matching data-layer search.
    ''' </summary>
    Public Function getPatinetSearchInfo(Optional _filter As String = "", Optional MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.getPatinetSearchInfo(_filter, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same argument shape as the patient search, forwarded to the bag search.
    ''' </summary>
    Public Function getBloodBagSearchInfo(Optional _filter As String = "", Optional MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.getBloodBagSearchInfo(_filter, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same argument shape again, forwarded to the donor and camp search.
    ''' </summary>
    Public Function getDonarCampSearchInfo(Optional _filter As String = "", Optional MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.getDonarCampSearchInfo(_filter, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The whole list of reminder DTOs is handed over in one call, and the Boolean result is the
    ''' data layer's.
    ''' </summary>
    Public Function CheckAndSendSMSOnRemindDonors(ByVal BloodBankDonorRemainderDTO As List(Of BloodBankDonorRemainderDTO), Optional MHCODE As String = "") As Boolean
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.CheckAndSendSMSOnRemindDonors(BloodBankDonorRemainderDTO, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' The constructor is called without parentheses, which VB treats the same as New
    ''' BloodBankDAL().
    ''' </summary>
    Public Function PartiallyCompletedCrossMatches(Optional ByVal RequestCode As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL
            Return _BloodBankDAL.PartiallyCompletedCrossMatches(RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same arguments as the partial list above, forwarded to the completed list.
    ''' </summary>
    Public Function FullyCompletedCrossMatches(Optional ByVal RequestCode As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL
            Return _BloodBankDAL.FullyCompletedCrossMatches(RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the data layer's String for the given bag number without trimming or checks.
    ''' </summary>
    Public Function GetBleedCodeFRMbagNo(ByVal bagNo As String, Optional MHCODE As String = "") As String

        Try
            Dim _BloodBankDAL As New BloodBankDAL
            Return _BloodBankDAL.GetBleedCodeFRMbagNo(bagNo, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The public order is bleed code, infection DTO, then hospital code, but the data layer
    ''' receives bleed code, hospital code, then infection DTO. The swap is done in the forwarded
    ''' call.
    ''' </summary>
    Public Function UpdateBleedingAsInactive(ByVal BleedCode As String, ByVal infArray As BloodBankBloodInfectionsDto, Optional MHCODE As String = "") As Boolean

        Try
            Dim _BloodBankDAL As New BloodBankDAL
            ' The argument order here matches the data layer's signature, not this method's own.
            Return _BloodBankDAL.UpdateBleedingAsInactive(BleedCode, MHCODE, infArray)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' sWord is required and MHCODE is optional, forwarded in that order.
    ''' </summary>
    Public Function GetBleedingTypes(ByVal sWord As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL
            Return _BloodBankDAL.GetBleedingTypes(sWord, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The patient number is required and forwarded with the optional hospital code.
    ''' </summary>
    Public Function DonorDetailsRequestFrmNS(ByVal pt_no As String, Optional ByVal MHCODE As String = "") As DataTable

        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.DonorDetailsRequestFrmNS(pt_no, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Requestdatestr is typed Date and is forwarded as a Date, between the patient number and the
    ''' request code.
    ''' </summary>
    Public Function NSstatusInfo(ByVal pt_no As String, ByVal Requestdatestr As Date, ByVal RequestCode As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.NSstatusInfo(pt_no, Requestdatestr, RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only the request code and hospital code are used, and both are forwarded as given.
    ''' </summary>
    Public Function NSstatusInfoList(ByVal RequestCode As String, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.NSstatusInfoList(RequestCode, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' BillDate is a DateTime passed through unchanged alongside the bill number.
    ''' </summary>
    Public Function BillDetails(ByVal BillNo As String, ByVal BillDate As DateTime, Optional ByVal MHCODE As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.BillDetails(BillNo, BillDate, MHCODE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' No Try block here, so a data-layer exception reaches the caller with its original type and
    ''' stack trace, unlike the wrapped methods above.
    ''' </summary>
    Public Function BloodStockSituationDetails(Optional MHCODE As String = "") As DataTable

        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.BloodStockSituationDetails(MHCODE)

    End Function

    ''' <summary>
    ''' Also unwrapped, so errors propagate exactly as the data layer raises them.
    ''' </summary>
    Public Function GetCrossMatchDataForPrint(Optional MHCODE As String = "") As DataTable

        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetCrossMatchDataForPrint(MHCODE)

    End Function

    ''' <summary>
    ''' MODCOde is required, and the four optional values follow it in the same order the data layer
    ''' takes them.
    ''' </summary>
    Public Function GetModuleBasedProcedures(ByVal MODCOde As String, Optional ByVal Word As String = "", Optional ByVal ouCode As String = "", Optional ByVal MHCODE As String = "", Optional ByVal sPdcode As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetModuleBasedProcedures(MODCOde, Word, ouCode, MHCODE, sPdcode)

    End Function

    ''' <summary>
    ''' The procedure code is required, and the result lists whatever the data layer returns for it.
    ''' </summary>
    Public Function GetProOutLet(ByVal ProCode As String, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetProOutLet(ProCode, MHCODE)
    End Function


    ''' <summary>
    ''' The request number is required and is forwarded with the optional hospital code.
    ''' </summary>
    Public Function GetAllProcedureDataByRequestNo(_ReqNO As String, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetAllProcedureDataByRequestNo(_ReqNO, MHCODE)
    End Function

    ''' <summary>
    ''' Both arguments are optional and are forwarded in declaration order.
    ''' </summary>
    Public Function GetAllOutLets(Optional ByVal _FIlter As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetAllOutLets(_FIlter, MHCODE)
    End Function


    ''' <summary>
    ''' The namespace-qualified name refers to the same BloodBankDAL type used everywhere else. Only
    ''' the local variable name differs.
    ''' </summary>
    Public Function GetMasterDataByPatientNo(_PT_NO As String, _Module As String, Optional ByVal MHCODE As String = "") As DataTable

        Dim _PatientDAL As New SqlDataLayer.BloodBankDAL()
        Return _PatientDAL.GetMasterDataByPatientNo(_PT_NO, _Module, MHCODE)

    End Function

    ''' <summary>
    ''' ModuleCode and MHCODE are both required, and MHCODE is the second argument rather than the
    ''' last. Positional callers must follow this order.
    ''' </summary>
    Public Function GetDonorQuestionnaire(ModuleCode As String, MHCODE As String, Optional DonorNo As String = "", Optional mode As String = "") As DataTable

        Dim _PatientDAL As New SqlDataLayer.BloodBankDAL()
        Return _PatientDAL.GetDonorQuestionnaire(ModuleCode, MHCODE, DonorNo, mode)

    End Function

    ''' <summary>
    ''' BloodbankDAL differs only in letter case from BloodBankDAL. VB identifiers are
    ''' case-insensitive, so both spellings name the same class.
    ''' </summary>
    Public Function GetChildQuestionnaireValues(ByVal DonorNo As String, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodbankDAL
        Return _BloodBankDAL.GetChildQuestionnaireValues(DonorNo, MHCODE)
    End Function
    ''' <summary>
    ''' Takes only the optional hospital code.
    ''' </summary>
    Public Function GetExpiryBagsDT(Optional MHCODE As String = "") As DataTable
        Dim objProDal As New BloodBankDAL
        Return objProDal.GetExpiryBagsDT(MHCODE)
    End Function

    ''' <summary>
    ''' The dictionary is passed by reference, so the data layer reads the caller's own instance.
    ''' </summary>
    Public Function UpdateStausPendingRequest(Data As Dictionary(Of String, String), Optional MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodbankDAL
        Return _BloodBankDAL.UpdateStausPendingRequest(Data, MHCODE)
    End Function


    ''' <summary>
    ''' All three arguments are optional and are forwarded in declaration order.
    ''' </summary>
    Public Function GetBagNumberListForReactionNotes(Optional ByVal sWord As String = "", Optional ByVal PatientId As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim params As New BloodbankDAL
        Return params.GetBagNumberListForReactionNotes(sWord, PatientId, MHCODE)
    End Function

    ''' <summary>
    ''' The whole list of rescreening DTOs is handed over in one call.
    ''' </summary>
    Public Function UpdateReScreening(DToList As List(Of BloodBankBagRescreeningDto), Optional ByVal MHCODE As String = "") As Boolean

        Dim _Rhdal As New BloodbankDAL

        Return _Rhdal.UpdateReScreening(DToList, MHCODE)

    End Function
    ''' <summary>
    ''' The public order ends with BloodVolume before MHCODE, but the forwarded call places MHCODE
    ''' before BloodVolume to match the data layer.
    ''' </summary>
    Public Function GetScreeningPendingList(Optional ByVal Rack As String = "", Optional ByVal BagNo As String = "", Optional ByVal Segment As String = "", Optional ByVal Lot As String = "", Optional ByVal BloodGroup As String = "", Optional ByVal Component As String = "", Optional ByVal TypeCode As String = "", Optional ByVal BloodVolume As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _Rhdal As New BloodbankDAL
        ' The order here follows the data-layer signature, so the last two arguments are crossed
        ' relative to this method's own parameter list.
        Return _Rhdal.GetScreeningPendingList(Rack, BagNo, Segment, Lot, BloodGroup, Component, TypeCode, MHCODE, BloodVolume)
    End Function

    ''' <summary>
    ''' Takes only the bag number and no hospital code.
    ''' </summary>
    Public Function GetReScreeningHistory(ByVal BGNO As String) As DataTable
        Dim _BloodBankDAL As New BloodbankDAL
        Return _BloodBankDAL.GetReScreeningHistory(BGNO)
    End Function

    ''' <summary>
    ''' Returns an Integer count for the given request code.
    ''' </summary>
    Public Function GetCrossMatchedBagsCountWithRequestCode(ByVal RequestCode As String, Optional ByVal MHCODE As String = "") As Integer
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.GetCrossMatchedBagsCountWithRequestCode(RequestCode, MHCODE)
    End Function

    ''' <summary>
    ''' HO_CODE is required and is forwarded before the optional hospital code.
    ''' </summary>
    Public Function GetBillCounterOutLets(ByVal HO_CODE As String, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.GetBillCounterOutLets(HO_CODE, MHCODE)
    End Function

    ''' <summary>
    ''' Returns a settings DTO rather than a table, straight from the data layer.
    ''' </summary>
    Public Function GetBloodBankParaMeterSettings(Optional ByVal MHCODE As String = "") As BloodBankParamSetingDTO
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.GetBloodBankParaMeterSettings(MHCODE)
    End Function
    ''' <summary>
    ''' Sends the settings DTO back to the data layer and returns its Boolean result.
    ''' </summary>
    Public Function SaveParameter(BBParamDTO As BloodBankParamSetingDTO, Optional ByVal MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.SaveParameter(BBParamDTO, MHCODE)
    End Function


    ''' <summary>
    ''' Takes only the optional hospital code.
    ''' </summary>
    Public Function GetDefaultBleedingType(Optional ByVal MHCODE As String = "") As DataTable

        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetDefaultBleedingType(MHCODE)

    End Function
    Public Function GetBagTypes(ByVal sWord As String, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBagTypes(sWord)
    End Function
    ''' <summary>
    ''' Returns a String from the data layer; any interpretation of it belongs to the caller.
    ''' </summary>
    Public Function ConfirmWhetherAdmitted(ByVal PTNO As String, Optional MHCODE As String = "") As String
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.ConfirmWhetherAdmitted(PTNO, MHCODE)
    End Function
    ''' <summary>
    ''' Both the yearly switch and the prefix are optional and are forwarded after MHCODE.
    ''' </summary>
    Public Function GetNextDonorID(Optional ByVal MHCODE As String = "", Optional ByVal donorIdYearly As Boolean = False, Optional ByVal donorIdPrefix As String = "") As String
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetNextDonorID(MHCODE, donorIdYearly, donorIdPrefix)
    End Function
    ''' <summary>
    ''' EdtMode defaults to False and comes first in the forwarded call.
    ''' </summary>
    Public Function RetrieveBulkWholeBlood(Optional ByVal EdtMode As Boolean = False, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.RetrieveBulkWholeBlood(EdtMode, MHCODE)
    End Function
    ''' <summary>
    ''' Has the same eight parameters in the same order as GetComponentWiseDetails but reaches a
    ''' separate data-layer query.
    ''' </summary>
    Public Function GetWholeBloodSeperatedComponents(Optional ByVal ProcessCode As String = "", Optional ByVal BleedCode As String = "", Optional ByVal BloodGroup As String = "", Optional ByVal WholeBloodBagNo As String = "", Optional ByVal Component As String = "", Optional ByVal ComponentBloodBagNo As String = "", Optional ByVal LabTechnican As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetWholeBloodSeperatedComponents(ProcessCode, BleedCode, BloodGroup, WholeBloodBagNo, Component, ComponentBloodBagNo, LabTechnican, MHCODE)
    End Function
    ''' <summary>
    ''' Takes only the optional hospital code.
    ''' </summary>
    Public Function BagTypesAccordingToStatus(Optional MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.BagTypesAccordingToStatus(MHCODE)
    End Function
    ''' <summary>
    ''' Both dates default to Date.MinValue, so a call without dates still sends two concrete values
    ''' to the data layer.
    ''' </summary>
    Public Function GetBagsDetailsWithStatus(Optional ByVal BagText As String = "", Optional ByVal BagStatus As String = "", Optional ByVal Component As String = "", Optional ByVal frmDate As DateTime = #12:00:00 AM#, Optional ByVal toDate As DateTime = #12:00:00 AM#, Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetBagsDetailsWithStatus(BagText, BagStatus, Component, frmDate, toDate, MHCODE)
    End Function
    ''' <summary>
    ''' Both arguments are optional and are forwarded as given.
    ''' </summary>
    Public Function GetWholeBloodSubComponents(Optional ByVal BagNo As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetWholeBloodSubComponents(BagNo, MHCODE)
    End Function
    ''' <summary>
    ''' Has no As clause, so it returns Object. MHCODE is required here.
    ''' </summary>
    Public Function DefaultOutLet(ByVal MHCODE As String)
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.DefaultOutLet(MHCODE)
    End Function
    ''' <summary>
    ''' Returns Object and takes no arguments.
    ''' </summary>
    Public Function DefaultBagGenType()
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.DefaultBagGenType()
    End Function
    ''' <summary>
    ''' BagContent defaults to "wb". Like the two methods above, the return type is Object because
    ''' no As clause is given.
    ''' </summary>
    Public Function ConfirmWhetherBagNumExists(ByVal BagNum As String, Optional ByVal BagContent As String = "wb", Optional ByVal MHCODE As String = "")
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.ConfirmWhetherBagNumExists(BagNum, BagContent, MHCODE)
    End Function
    ''' <summary>
    ''' _User defaults to Nothing rather than an empty string, and that Nothing is forwarded as-is.
    ''' </summary>
    Public Function CheckAndUpdateBaseTableValues(Optional ByVal _User As String = Nothing, Optional MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.CheckAndUpdateBaseTableValues(_User, MHCODE)
    End Function
    ''' <summary>
    ''' M and Y are Integers, and the Integer result is returned unchanged.
    ''' </summary>
    Public Function CheckMIexist(ByVal M As Integer, ByVal Y As Integer, Optional ByVal MHCODE As String = "") As Integer
        Dim _Rhdal As New BloodbankDAL
        Return _Rhdal.CheckMIexist(M, Y, MHCODE)
    End Function

    ''' <summary>
    ''' Forwards the DTO and hospital code and returns the data layer's Boolean.
    ''' </summary>
    Public Function InsertMinputs(ByVal _BBMIdto As BBMInputDto, Optional ByVal MHCODE As String = "") As Boolean
        Dim _Rhdal As New BloodbankDAL
        Return _Rhdal.InsertMinputs(_BBMIdto, MHCODE)
    End Function

    ''' <summary>
    ''' Integer parameters with a default of Nothing take the value 0 in VB, so an omitted month,
    ''' year or report ID reaches the data layer as 0.
    ''' </summary>
    Public Function GetExistingMIs(Optional ByVal _Month As Integer = Nothing, Optional ByVal _Year As Integer = Nothing, Optional ByVal reportID As Integer = Nothing, Optional ByVal MHCODE As String = "") As DataTable
        Dim _DAL As New BloodbankDAL()
        Return _DAL.GetExistingMIs(_Month, _Year, reportID, MHCODE)
    End Function

    ''' <summary>
    ''' Month, year and hospital code are all required for this report query.
    ''' </summary>
    Public Function GetDonorDetailsForMonthlyReport(ByVal _Month As Integer, ByVal _Year As Integer, ByVal _MHCODE As String) As DataTable
        Dim param As New BloodbankDAL
        Return param.GetDonorDetailsForMonthlyReport(_Month, _Year, _MHCODE)

    End Function

    ''' <summary>
    ''' Adds a required infection string between the year and the hospital code.
    ''' </summary>
    Public Function GetInfectionDetailsForMonthlyReport(ByVal _Month As Integer, ByVal _Year As Integer, ByVal _infection As String, ByVal _MHCODE As String) As DataTable
        Dim param As New BloodbankDAL
        Return param.GetInfectionDetailsForMonthlyReport(_Month, _Year, _infection, _MHCODE)
    End Function


    ''' <summary>
    ''' Same three required arguments as the donor report, forwarded to the stock query.
    ''' </summary>
    Public Function GetComponentStockDetailsForMonthlyReport(ByVal _Month As Integer, ByVal _Year As Integer, ByVal _MHCODE As String) As DataTable
        Dim param As New BloodbankDAL
        Return param.GetComponentStockDetailsForMonthlyReport(_Month, _Year, _MHCODE)

    End Function

    ''' <summary>
    ''' Same argument shape, forwarded to the discarded stock query.
    ''' </summary>
    Public Function GetDiscradedStock(ByVal _Month As Integer, ByVal _Year As Integer, ByVal _MHCODE As String) As DataTable

        Dim param As New BloodbankDAL
        Return param.GetDiscradedStock(_Month, _Year, _MHCODE)

    End Function


    ''' <summary>
    ''' The hospital code is required.
    ''' </summary>
    Public Function GetStockPeriod(ByVal _MHCODE As String) As DataTable
        Dim param As New BloodbankDAL
        Return param.GetStockPeriod(_MHCODE)
    End Function

    ''' <summary>
    ''' Takes no arguments.
    ''' </summary>
    Public Function GetHospitals() As DataTable
        Dim param As New BloodbankDAL
        Return param.GetHospitals()
    End Function

    ''' <summary>
    ''' The hospital code is optional here, unlike in the neighbouring stock methods.
    ''' </summary>
    Public Function GetHospitalBillcounterMappingInfo(Optional ByVal _MHCODE As String = "") As DataTable
        Dim param As New BloodBankDAL
        Return param.GetHospitalBillcounterMappingInfo(_MHCODE)
    End Function
    ''' <summary>
    ''' The hospital code is required and is the only argument.
    ''' </summary>
    Public Function GetAsOnStockSummary(ByVal _MHCODE As String) As DataTable
        Dim param As New BloodbankDAL
        Return param.GetAsOnStockSummary(_MHCODE)
    End Function
    ''' <summary>
    ''' The hospital code comes first, followed by the component.
    ''' </summary>
    Public Function GetAsOnComponentSummary(ByVal _MHCODE As String, ByVal _Component As String) As DataTable
        Dim param As New BloodbankDAL
        Return param.GetAsOnComponentSummary(_MHCODE, _Component)
    End Function
    ''' <summary>
    ''' Adds an assigned-status string after the component.
    ''' </summary>
    Public Function GetAsOnComponentSummaryForStatisticsReport(ByVal _MHCODE As String, ByVal _Component As String, ByVal assignedStatus As String) As DataTable
        Dim param As New BloodbankDAL
        Return param.GetAsOnComponentSummaryForStatisticsReport(_MHCODE, _Component, assignedStatus)
    End Function
    ''' <summary>
    ''' Returns an Integer count. The component is optional.
    ''' </summary>
    Public Function GetStockCount(ByVal _MHCODE As String, Optional ByVal _Component As String = "") As Integer
        Dim param As New BloodbankDAL
        Return param.GetStockCount(_MHCODE, _Component)
    End Function

    ''' <summary>
    ''' Same arguments as the stock count but returns a DataTable.
    ''' </summary>
    Public Function GetStockDescCount(ByVal _MHCODE As String, Optional ByVal _Component As String = "") As DataTable
        Dim param As New BloodbankDAL
        Return param.GetStockDescCount(_MHCODE, _Component)
    End Function


    ''' <summary>
    ''' PtNo has no type and the method has no As clause, so both are Object. Any value is accepted
    ''' at compile time and goes to the data layer unchanged.
    ''' </summary>
    Public Function GetLoadCrossMatchMarking(ByVal PtNo)
        Dim objDAL As New BloodbankDAL
        Return objDAL.GetLoadCrossMatchMarking(PtNo)
    End Function

    ''' <summary>
    ''' Takes a user code and returns the data layer's table.
    ''' </summary>
    Public Function GetDefaultLabTechnician(ByVal US_CODE As String) As DataTable
        Dim objDAL As New bloodbankDAL
        Return objDAL.GetDefaultLabTechnician(US_CODE)
    End Function

    ''' <summary>
    ''' Both arguments are required Strings, and the untyped return is Object.
    ''' </summary>
    Public Function GetBloodGroupExistStatus(ByVal GroupName As String, ByVal Polarity As String)
        Dim objDAL As New BloodbankDAL
        Return objDAL.GetBloodGroupExistStatus(GroupName, Polarity)
    End Function

    ''' <summary>
    ''' Mode is a single Char and the result is a Char. The call goes to a data-layer method named
    ''' SaveBBCrossMatchReservation rather than one matching this method's name.
    ''' </summary>
    Public Function SaveCrossMatchMarking(ByVal BlCrosDTO As BBCrossMatchReservationDto, ByVal Mode As Char) As Char
        Dim objDAL As New BloodbankDAL
        Return objDAL.SaveBBCrossMatchReservation(BlCrosDTO, Mode)
    End Function

    ''' <summary>
    ''' Takes only the serial number, with no hospital code.
    ''' </summary>
    Public Function CancelMrkedCrossMatchBag(ByVal Slno As String) As Boolean
        Dim objDAL As New BloodbankDAL
        Return objDAL.CancelMrkedCrossMatchBag(Slno)
    End Function


    ''' <summary>
    ''' MhCode is required and comes first, followed by the optional filter and status.
    ''' </summary>
    Public Function GetBagNumbers(ByVal MhCode As String, Optional ByVal sFilter As String = "", Optional ByVal status As String = "") As DataTable

        Dim objDAL As New BloodbankDAL
        Return objDAL.GetBagNumbers(MhCode, sFilter, status)
    End Function

    ''' <summary>
    ''' Mode defaults to an empty string, and the return type is Object because no As clause is
    ''' given.
    ''' </summary>
    Public Function SaveBulkSale(BulkSalemastDto As BloodBankBulkSaleDTO, Optional ByVal Mode As String = "")
        Dim objDAL As New BloodbankDAL
        Return objDAL.SaveBulkSale(BulkSalemastDto, Mode)
    End Function
    ''' <summary>
    ''' Both the date and the hospital code are required.
    ''' </summary>
    Public Function GetBulkSaleList(ByVal FDate As Date, ByVal MhCode As String) As DataTable
        Dim objDAL As New BloodbankDAL
        Return objDAL.GetBulkSaleList(FDate, MhCode)
    End Function

    ''' <summary>
    ''' Returns Object. SegmentNum and MHCODE are required, and BleedCode is optional.
    ''' </summary>
    Public Function ConfirmWhetherSegementNumExists(ByVal SegmentNum As String, ByVal MHCODE As String, Optional ByVal BleedCode As String = "")

        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.ConfirmWhetherSegementNumExists(SegmentNum, MHCODE, BleedCode)
    End Function

    ''' <summary>
    ''' All three arguments are optional and are forwarded in declaration order.
    ''' </summary>
    Public Function GetMiddleDataBloodRequests(Optional ByVal RequestCode As String = "", Optional ByVal MHCODE As String = "", Optional ByVal _Filter As String = "") As DataTable
        Try
            Dim _BloodBankDAL As New BloodBankDAL()
            Return _BloodBankDAL.GetMiddleDataBloodRequests(RequestCode, MHCODE, _Filter)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' No As clause, so the Object returned is the DataTable held in _Dt. Callers can cast it back
    ''' to DataTable.
    ''' </summary>
    Public Function getExpairyDateForBag(ByVal screeningCode As Integer)
        Dim _BbankDal As New BloodBankDAL()
        Dim _Dt As DataTable = _BbankDal.getExpairyDateForBag(screeningCode)
        Return _Dt
    End Function
    ''' <summary>
    ''' Forwards to getComponentHeaderLotNo, a data-layer name that differs from this method's name.
    ''' </summary>
    Public Function getComponentHeader(ByVal bleedCode As String) As DataTable
        Dim _BbankDal As New BloodBankDAL()
        Dim _Dt As DataTable = _BbankDal.getComponentHeaderLotNo(bleedCode)
        Return _Dt
    End Function
    ''' <summary>
    ''' VB allows a parameterless method call without parentheses, so this is an ordinary call to
    ''' GetBloodBagRetDetl.
    ''' </summary>
    Public Function GetBloodBagRetDetl() As DataTable
        Try
            Dim obj As New BloodBankDAL
            Return obj.GetBloodBagRetDetl
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The DTO is the only argument, and no hospital code is passed.
    ''' </summary>
    Public Function UpdatePendingBagRemarks(ByVal _BloodbankDTO As BloodBankPendinReturnedBagDTO) As Boolean
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.UpdatePendingBagRemarks(_BloodbankDTO)
    End Function
    ''' <summary>
    ''' sWord is required and is the only argument.
    ''' </summary>
    Public Function GetDiscardReason(ByVal sWord As String) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL()
        Return _BloodBankDAL.GetDiscardReason(sWord)
    End Function
    ''' <summary>
    ''' MHCode has no type and is therefore Object, forwarded unchanged.
    ''' </summary>
    Public Function DDLCancelRemakStatus(ByVal MHCode) As Boolean
        Dim objDAL As New BloodBankDAL
        Return objDAL.DDLCancelRemakStatus(MHCode)
    End Function

    ''' <summary>
    ''' The result is returned by assigning to the function's own name, which VB returns when the
    ''' method ends.
    ''' </summary>
    Public Function checkFinalbagnumberExist(ByVal finalbagno As String) As Boolean
        Dim _BloodBankDAL As New BloodBankDAL
        checkFinalbagnumberExist = _BloodBankDAL.checkFinalbagnumberExist(finalbagno)
    End Function

    ''' <summary>
    ''' patId is untyped Object, and the result is returned through the function-name assignment.
    ''' </summary>
    Public Function checkBlockedPatient(ByVal patId) As DataTable
        Dim _BloodBankDAL As New BloodBankDAL
        checkBlockedPatient = _BloodBankDAL.checkBlockedPatient(patId)
    End Function

    ''' <summary>
    ''' Parameterless call written without parentheses.
    ''' </summary>
    Public Function loadBloodPolarity() As DataTable
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.loadBloodPolarity
    End Function

    ''' <summary>
    ''' The single request DTO and the list of procedure DTOs are passed together, with EntryFrom
    ''' optional.
    ''' </summary>
    Public Function SaveProcedureRequest(ByVal _patreqdto As ProcedureRequestDto, ByVal _ListProcedure As List(Of ProcedureRequestDto), Optional ByVal EntryFrom As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.SaveProcedureRequest(_patreqdto, _ListProcedure, EntryFrom)
    End Function
    ''' <summary>
    ''' Three required values and an optional second address line are forwarded for an Integer
    ''' count.
    ''' </summary>
    Public Function GetPatientCount(ByVal name As String, ByVal dob As String, ByVal add1 As String, Optional ByVal add2 As String = "") As Integer
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.GetPatientCount(name, dob, add1, add2)
    End Function
    ''' <summary>
    ''' Has no As clause, so it returns Object from the data layer.
    ''' </summary>
    Public Function GetLastBscSlno()
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.GetLastBscSlno()
    End Function
    ''' <summary>
    ''' Same arguments as the bulk sale list but reaches the detail query.
    ''' </summary>
    Public Function GetBulkSaleDetails(ByVal FDate As Date, ByVal MhCode As String) As DataTable
        Dim objDAL As New BloodbankDAL
        Return objDAL.GetBulkSaleDetails(FDate, MhCode)
    End Function

    ''' <summary>
    ''' donorID is untyped and the Boolean comes straight from the data layer.
    ''' </summary>
    Public Function CheckIfBloodGroupUpdated(ByVal donorID) As Boolean
        Dim objDAL As New BloodbankDAL
        Return objDAL.CheckIfBloodGroupUpdated(donorID)
    End Function

    ''' <summary>
    ''' Same shape as the blood group check, for the Rh value.
    ''' </summary>
    Public Function CheckIfRhUpdated(ByVal donorID) As Boolean
        Dim objDAL As New BloodbankDAL
        Return objDAL.CheckIfRhUpdated(donorID)
    End Function

    ''' <summary>
    ''' The filter conditions are optional and are forwarded as one string.
    ''' </summary>
    Public Function GetSalutationForDonorRegistration(Optional sFilterConditions As String = "") As DataTable
        Dim objDAL As New BloodbankDAL
        Return objDAL.GetSalutationForDonorRegistration(sFilterConditions)
    End Function

    ''' <summary>
    ''' Takes the same bleeding DTO type as InsertBleedingInfo, with an Integer editCode, but
    ''' reaches the reject method.
    ''' </summary>
    Public Function RejectBleedingInfo(_BloodBankBleedingInfoDto As BloodBankBleedingInfoDto, ByVal editCode As Integer, Optional MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.RejectBleedingInfo(_BloodBankBleedingInfoDto, editCode, MHCODE)
    End Function

    ''' <summary>
    ''' The parameter is typed BloodBankReScreeningDto even though it is named after the bleeding
    ''' DTO. Callers must pass a rescreening DTO.
    ''' </summary>
    Public Function HoldBleedingInfo(_BloodBankBleedingInfoDto As BloodBankReScreeningDto, ByVal editCode As Integer, Optional MHCODE As String = "") As Boolean
        Dim _BloodBankDAL As New BloodBankDAL
        Return _BloodBankDAL.HoldBleedingInfo(_BloodBankBleedingInfoDto, editCode, MHCODE)
    End Function
    ''' <summary>
    ''' The serial number is optional and is forwarded after the bill number and date.
    ''' </summary>
    Public Function GetBillDetails(Bmno As String, bmddate As DateTime, Optional bmcSlno As String = "") As DataTable
        Dim _BloodBankDAL As New BloodbankDAL
        Return _BloodBankDAL.GetBillDetails(Bmno, bmddate, bmcSlno)
    End Function
    ''' <summary>
    ''' Takes only btCode and returns the data layer's table.
    ''' </summary>
    Public Function GetConspData(btCode As String) As DataTable
        Dim _BloodBankDAL As New BloodbankDAL
        Return _BloodBankDAL.GetConspData(btCode)
    End Function

End Class
