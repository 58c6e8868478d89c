''' <summary>
''' One examination record kept as flat fields with a property for each. No property checks, trims
''' or converts what it is given. Any format, range or required-field rule has to be enforced by the
''' code that fills or reads this object.
''' </summary>
Public Class SpectacleDto
    Inherits DTO

#Region "Private Fields"
    ''' <summary>
    ''' The identity and visit strings from here to _HospitalCode are never assigned in the
    ''' constructor. They stay Nothing until a caller sets them, so a check for "" alone will not
    ''' catch an unset value.
    ''' </summary>
    Private _ptno As String
    ''' <summary>
    ''' Like _ptno, _vsc_slno is Nothing after New(). String.IsNullOrEmpty treats Nothing and "" the
    ''' same way, so that test catches both an unset serial and one a caller cleared to "".
    ''' </summary>
    Private _vsc_slno As String
    ''' <summary>
    ''' _docode has no initializer and the constructor skips it. Reading docode before it is
    ''' assigned yields Nothing, so docode.Trim() at that point raises NullReferenceException.
    ''' </summary>
    Private _docode As String
    ''' <summary>
    ''' A DateTime field that is never set holds DateTime.MinValue. That value is the only sign that
    ''' no date was supplied.
    ''' </summary>
    Private _eye_date As DateTime
    ''' <summary>
    ''' Unlike the strings beside it, _Pat_type is assigned in the constructor, to "O". A fresh
    ''' record therefore never reads Nothing here. Nothing appears only if a caller assigns it.
    ''' </summary>
    Private _Pat_type As String
    ''' <summary>
    ''' Starts as Nothing. In Visual Basic, us_code = "" is True when the field is Nothing, but
    ''' us_code.Equals("") throws. So the comparison style decides whether an unset code is caught
    ''' or crashes the caller.
    ''' </summary>
    Private _us_code As String
    ''' <summary>
    ''' Starts as Nothing. The setter also stores a code made only of spaces unchanged.
    ''' String.IsNullOrWhiteSpace is the check that rejects Nothing, "" and "   " together.
    ''' </summary>
    Private _NSUS_code As String
    ''' <summary>
    ''' Kept as text with no format of its own, so leading zeros and spaces are stored exactly as
    ''' written. For example, "007" and "7" are two different keys here.
    ''' </summary>
    Private _opn_key As String
    ''' <summary>
    ''' Stored next to _vsc_slno with no link between them. The two serial strings can hold
    ''' different text, or one can be Nothing while the other is filled.
    ''' </summary>
    Private _VisitSlNo As String
    ''' <summary>
    ''' Like _eye_date, this starts at DateTime.MinValue. Nothing keeps it in step with _eye_date,
    ''' so the two dates can differ.
    ''' </summary>
    Private _VisitDate As DateTime
    ''' <summary>
    ''' Left at Nothing by the constructor. A record passed on without this being set carries
    ''' Nothing, not an empty code.
    ''' </summary>
    Private _HospitalCode As String
    ''' <summary>
    ''' An Integer that starts at 0. A zero here cannot be told apart from a record whose code was
    ''' never assigned.
    ''' </summary>
    Private _eye_code As Integer
    ''' <summary>
    ''' Each measurement in this block is split into a sign string and a value string. Both halves
    ''' start empty, and either can be set without the other. A reader rebuilding the figure must
    ''' join them and handle a missing half. For example, sign "-" with value "" joins to "-".
    ''' </summary>
    Private _sphdvL_sign As String
    ''' <summary>
    ''' Value half of the first sign/value pair. Both halves start as "", so sign &amp; value on a
    ''' fresh record joins to "". That lets a reader tell that neither half was filled.
    ''' </summary>
    Private _sphdvL_value As String
    ''' <summary>
    ''' Right-side partner of the L pair above. The L and R pairs are separate fields, so filling
    ''' the L pair leaves these at "".
    ''' </summary>
    Private _sphdvR_sign As String
    Private _sphdvR_value As String
    ''' <summary>
    ''' The nv pairs match the dv pairs field for field but are stored apart. Nothing copies a dv
    ''' sign or value into the matching nv field.
    ''' </summary>
    Private _sphnvL_sign As String
    Private _sphnvL_value As String
    Private _sphnvR_sign As String
    Private _sphnvR_value As String
    ''' <summary>
    ''' The cyl pairs are split the same way as the sph pairs. Sign "-" with value "0.75" joins to
    ''' "-0.75". Sign "" with value "0.75" joins to "0.75", with no sign at all, so the reader
    ''' cannot tell an omitted sign from a positive one.
    ''' </summary>
    Private _cyldvL_sign As String
    Private _cyldvL_value As String
    Private _cyldvR_sign As String
    Private _cyldvR_value As String
    ''' <summary>
    ''' Last of the sign/value pairs. sph and cyl, dv and nv, L and R give sixteen strings in this
    ''' block, and the constructor sets all of them to "".
    ''' </summary>
    Private _cylnvL_sign As String
    Private _cylnvL_value As String
    Private _cylnvR_sign As String
    Private _cylnvR_value As String
    ''' <summary>
    ''' Axis values are free strings, so the type does not restrict them to digits or to any range.
    ''' </summary>
    Private _AxisDVL As String
    ''' <summary>
    ''' The four axis strings are split by side and by dv/nv. None is derived from another, so a
    ''' near axis is not filled in from the distance axis.
    ''' </summary>
    Private _AxisNVL As String
    Private _AxisDVR As String
    Private _AxisNVR As String
    ''' <summary>
    ''' Vision values are compared as text. Under ordinal string order "6/12" sorts before "6/6",
    ''' because the third character '1' is less than '6'. Any ordering by acuity needs parsing by
    ''' the caller.
    ''' </summary>
    Private _visionDVR As String
    Private _visionDVL As String
    Private _visionNVR As String
    ''' <summary>
    ''' These are declared R before L, while the axis fields above list L first. Code that copies
    ''' fields by position rather than by name would cross the sides.
    ''' </summary>
    Private _visionNVL As String
    ''' <summary>
    ''' The prescription extras from here to _Advice are plain strings with no fixed format.
    ''' </summary>
    Private _IncrFactor As String
    ''' <summary>
    ''' A String, not a Boolean. Whatever text the writer uses for a choice has to match exactly
    ''' what the reader compares against, case included.
    ''' </summary>
    Private _Bifical As String
    ''' <summary>
    ''' Kept as text, so "62" and "62 mm" are both accepted. A numeric check such as Double.TryParse
    ''' has to run in the caller.
    ''' </summary>
    Private _IPD As String
    Private _Tint As String
    Private _Advice As String
    ''' <summary>
    ''' The R and L fields are separate storage, with no link between them. Copying one side to the
    ''' other has to be done field by field.
    ''' </summary>
    Private _armSphR As String
    ''' <summary>
    ''' The arm fields come in R/L pairs for sph, cyl and axis, six strings in all. Each is "" after
    ''' New().
    ''' </summary>
    Private _armSphL As String
    Private _armCylR As String
    Private _armCylL As String
    Private _armAxisR As String
    Private _armAxisL As String
    ''' <summary>
    ''' First of twelve Pgp strings: sph, axis, cyl, vision, add and add-vision for each side.
    ''' </summary>
    Private _PgpSphR As String
    Private _PgpSphL As String
    Private _PgpAxisR As String
    Private _PgpAxisL As String
    Private _PgpCylR As String
    Private _PgpCylL As String
    Private _PgpVisionR As String
    Private _PgpVisionL As String
    ''' <summary>
    ''' The add strings are stored apart from the sph strings. Nothing here adds them, so any
    ''' combined figure has to be parsed and computed by the caller.
    ''' </summary>
    Private _PgpAddR As String
    Private _PgpAddL As String
    ''' <summary>
    ''' In the add-vision pair, L is declared before R, the reverse of the pairs above it. The
    ''' names, not the declaration order, tell which side a value belongs to.
    ''' </summary>
    Private _PgpAddVisionL As String
    Private _PgpAddVisionR As String
    ''' <summary>
    ''' Duration is kept as two strings that are filled independently. Nothing checks that one is
    ''' set when the other is.
    ''' </summary>
    Private _PgDurationtxt As String
    ''' <summary>
    ''' For example, txt "6" with ddl "" is stored as it is. A reader joining the two gets "6" and
    ''' nothing else, and must decide what a missing half means.
    ''' </summary>
    Private _PgDurationddl As String
    ''' <summary>
    ''' The Uav block holds six strings, SPh or Sph, Cyl and Ph for each side. All are "" after
    ''' New().
    ''' </summary>
    Private _UavSPhR As String
    Private _UavSphL As String
    Private _UavCylR As String
    Private _UavCylL As String
    Private _UavPhR As String
    Private _UavPhL As String
    ''' <summary>
    ''' The Aidedav block matches the Uav block name for name but is separate storage. Copying the
    ''' Uav values across takes six separate assignments.
    ''' </summary>
    Private _AidedavSPhR As String
    Private _AidedavSphL As String
    Private _AidedavCylR As String
    Private _AidedavCylL As String
    Private _AidedavPhR As String
    Private _AidedavPhL As String
    ''' <summary>
    ''' One free-text field for the whole record, unlike the per-side fields around it.
    ''' </summary>
    Private _Drug As String
    ''' <summary>
    ''' Subc, Pmt and Acc each repeat the Pgp block's twelve-string layout. The blocks are distinct
    ''' fields, so code written for one block does not touch the others.
    ''' </summary>
    Private _SubcSphR As String
    Private _SubcSphL As String
    Private _SubcAxisR As String
    Private _SubcAxisL As String
    Private _SubcCylR As String
    Private _SubcCylL As String
    Private _SubcVisionR As String
    Private _SubcVisionL As String
    Private _SubcAddR As String
    Private _SubcAddL As String
    Private _SubcAddVisionL As String
    Private _SubcAddVisionR As String
    ''' <summary>
    ''' Pmt block, same twelve-string R/L layout as Subc above, with its add-vision pair also
    ''' declared L before R.
    ''' </summary>
    Private _PmtSphR As String
    Private _PmtSphL As String
    Private _PmtAxisR As String
    Private _PmtAxisL As String
    Private _PmtCylR As String
    Private _PmtCylL As String
    Private _PmtVisionR As String
    Private _PmtVisionL As String
    Private _PmtAddR As String
    Private _PmtAddL As String
    Private _PmtAddVisionL As String
    Private _PmtAddVisionR As String
    ''' <summary>
    ''' Last of the four twelve-string blocks. With Pgp, Subc and Pmt that makes forty-eight
    ''' strings, all set to "" in New().
    ''' </summary>
    Private _AccSphR As String
    Private _AccSphL As String
    Private _AccAxisR As String
    Private _AccAxisL As String
    Private _AccCylR As String
    Private _AccCylL As String
    Private _AccVisionR As String
    Private _AccVisionL As String
    Private _AccAddR As String
    Private _AccAddL As String
    Private _AccAddVisionL As String
    Private _AccAddVisionR As String
    ''' <summary>
    ''' The Iop group is twelve strings: Nct, Vision, Sph, sphVision, At and AtVision for each side.
    ''' Numbers typed here stay text, so "18" and "18.0" are different stored values.
    ''' </summary>
    Private _IopNctR As String
    Private _IopNctL As String
    Private _IopVisionR As String
    Private _IopVisionL As String
    ''' <summary>
    ''' Iop Sph pair. It is separate from the Pgp, Subc, Pmt and Acc Sph fields even though the
    ''' names overlap.
    ''' </summary>
    Private _IopSphR As String
    Private _IopSphL As String
    Private _IopsphVisionR As String
    Private _IopsphVisionL As String
    ''' <summary>
    ''' Iop At pair, followed by its AtVision pair. Each of the four is set on its own.
    ''' </summary>
    Private _IopAtR As String
    Private _IopAtL As String
    Private _IopAtVisionR As String
    Private _IopAtVisionL As String
    ''' <summary>
    ''' These four H/V strings are separate from the numbered EEC_RetinoR1..R8 and L1..L8 slots
    ''' further down. Filling one set leaves the other at "".
    ''' </summary>
    Private _RetinoRH As String
    Private _RetinoRV As String
    Private _RetinoLH As String
    Private _RetinoLV As String
    ''' <summary>
    ''' Service and Comment belong to the record as a whole. EEC_DIALService and EEC_DIALcomment
    ''' further down are different storage with the same kind of content.
    ''' </summary>
    Private _Service As String
    Private _Comment As String
    ''' <summary>
    ''' These per-side fields are independent of the similarly named EEC_ fields further down.
    ''' Setting one never changes the other.
    ''' </summary>
    Private _CTestR As String
    ''' <summary>
    ''' Written with a lower-case t, unlike _CTestR. Visual Basic code ignores the case difference,
    ''' but reflection calls such as GetProperty match case by default, so a case-sensitive lookup
    ''' needs the exact spelling.
    ''' </summary>
    Private _CtestL As String
    ''' <summary>
    ''' The OMove and PReaction pairs follow the same R/L layout as the CTest pair, each side stored
    ''' separately.
    ''' </summary>
    Private _OMoveR As String
    Private _OMoveL As String
    Private _PReactionR As String
    Private _PReactionL As String
    ''' <summary>
    ''' The record status sits next to the billing and delivery fields. None of the three groups
    ''' updates the others.
    ''' </summary>
    Private _status As String
    ''' <summary>
    ''' On a fresh record, status is "P" and billremark is "". A check on billremark alone shows
    ''' whether billing text has been written, whatever the status code says.
    ''' </summary>
    Private _billremark As String
    ''' <summary>
    ''' Starts as "". It holds the bill user code apart from us_code and NSUS_code, which start as
    ''' Nothing instead.
    ''' </summary>
    Private _billuscode As String
    ''' <summary>
    ''' The delivery pair matches the bill pair: a remark and a user code, both "" on a new record.
    ''' </summary>
    Private _deliveredremark As String
    Private _delivereduscode As String
    ''' <summary>
    ''' The EEN_ fields are Integer or Double and are not touched by the constructor, so they start
    ''' at 0. For any of them, 0 means both "measured as zero" and "never entered".
    ''' </summary>
    Private _EEN_SCHIOTZRE As Integer
    ''' <summary>
    ''' An Integer pair per side, both 0 after New(). A caller converting text must handle empty
    ''' input first, because CInt("") throws InvalidCastException.
    ''' </summary>
    Private _EEN_SCHIOTZLE As Integer
    ''' <summary>
    ''' The DUCT and CCT pairs below follow the same Integer-per-side layout and start at 0.
    ''' </summary>
    Private _EEN_DUCTRE As Integer
    Private _EEN_DUCTLE As Integer
    Private _EEN_CCTRE As Integer
    Private _EEN_CCTLE As Integer
    ''' <summary>
    ''' This Integer is a separate field from the string _EEC_ACONSTRE and from _EEC_AConstplus. No
    ''' code here keeps the three consistent.
    ''' </summary>
    Private _EEN_ACONST As Integer
    ''' <summary>
    ''' The Double fields keep fractions, but they still start at 0 and have no separate "unset"
    ''' marker.
    ''' </summary>
    Private _EEN_VRE As Double
    ''' <summary>
    ''' A Double that starts at 0. Accumulated arithmetic is inexact in binary floating point: 0.1 +
    ''' 0.2 is not equal to 0.3. Equality tests on computed values need a tolerance.
    ''' </summary>
    Private _EEN_VLE As Double
    Private _EEN_HRE As Double
    Private _EEN_HLE As Double
    ''' <summary>
    ''' A Double also accepts NaN and infinities. NaN is unequal even to itself, so a test such as
    ''' value = 0 is False for NaN and the value passes as if it had been measured.
    ''' </summary>
    Private _EEN_AXILENGTHRE As Double
    Private _EEN_AXILENGTHLE As Double
    ''' <summary>
    ''' From here on, the EEC_ fields are strings and every one starts as "" in the constructor.
    ''' </summary>
    Private _EEC_PCIOLPRE As String
    ''' <summary>
    ''' The PCIOLP and ACIOLP pairs are strings, not Doubles, even though EEN_IOLPOWER a few lines
    ''' down is numeric.
    ''' </summary>
    Private _EEC_PCIOLPLE As String
    Private _EEC_ACIOLPRE As String
    Private _EEC_ACIOLPLE As String
    Private _EEC_ACONSTRE As String
    ''' <summary>
    ''' A Double placed among EEC_ strings. The constructor's "" assignments skip it, so it starts
    ''' at 0, and its property returns a Double, not text.
    ''' </summary>
    Private _EEN_IOLPOWER As Double
    ''' <summary>
    ''' These Integer fields are separate from the string fields _EEC_colourvisionR and
    ''' _EEC_colourvisionL further down, and each is written independently.
    ''' </summary>
    Private _EEN_COLORVISIONRE As Integer
    ''' <summary>
    ''' Integer partner of EEN_COLORVISIONRE. It starts at 0 and is not read from the string
    ''' colour-vision fields.
    ''' </summary>
    Private _EEN_COLORVISIONLE As Integer
    ''' <summary>
    ''' The four Wetret strings split V and H for OD and OS. Each is set on its own.
    ''' </summary>
    Private _EEC_DIALWetretODV As String
    Private _EEC_DIALWetretODH As String
    Private _EEC_DIALWetretOSV As String
    Private _EEC_DIALWetretOSH As String
    ''' <summary>
    ''' Subj, PMT and ACC below each hold sph, cyl, axis and add for OD and OS, eight strings per
    ''' group. The groups share no storage.
    ''' </summary>
    Private _EEC_DIALSubjODSPH As String
    Private _EEC_DIALSubjOSSPH As String
    Private _EEC_DIALSubjODCYL As String
    Private _EEC_DIALSubjOSCYL As String
    Private _EEC_DIALSubjODAxis As String
    Private _EEC_DIALSubjOSAxis As String
    Private _EEC_DIALSubjADDOD As String
    Private _EEC_DIALSubjADDOS As String
    ''' <summary>
    ''' PMT group, laid out like the Subj group above, eight separate strings.
    ''' </summary>
    Private _EEC_DIALPMTODSPH As String
    Private _EEC_DIALPMTOSSPH As String
    Private _EEC_DIALPMTODCYL As String
    Private _EEC_DIALPMTOSCYL As String
    Private _EEC_DIALPMTODAxis As String
    Private _EEC_DIALPMTOSAxis As String
    Private _EEC_DIALPMTADDOD As String
    Private _EEC_DIALPMTADDOS As String
    ''' <summary>
    ''' ACC group, the third eight-string block. It is not derived from the Subj or PMT values.
    ''' </summary>
    Private _EEC_DIALACCODSPH As String
    Private _EEC_DIALACCOSSPH As String
    Private _EEC_DIALACCODCYL As String
    Private _EEC_DIALACCOSCYL As String
    Private _EEC_DIALACCODAxis As String
    Private _EEC_DIALACCOSAxis As String
    Private _EEC_DIALACCADDOD As String
    Private _EEC_DIALACCADDOS As String
    ''' <summary>
    ''' The ...sel strings are stored beside the values they sit next to, but nothing ties a
    ''' selection string to its matching value.
    ''' </summary>
    Private _EEC_DIALSubjODSel As String
    ''' <summary>
    ''' The sel names mix "Sel" and "sel". That makes no difference to Visual Basic code, which
    ''' ignores case, but a case-sensitive name lookup has to copy each spelling exactly.
    ''' </summary>
    Private _EEC_DIALSubjOSsel As String
    Private _EEC_DIALSubjADDODSel As String
    Private _EEC_DIALSubjADDOSSel As String
    Private _EEC_DIALPMTODsel As String
    Private _EEC_DIALPMTOSsel As String
    Private _EEC_DIALPMTADDODsel As String
    Private _EEC_DIALPMTADDOSsel As String
    Private _EEC_DIALACCODsel As String
    Private _EEC_DIALACCOSsel As String
    Private _EEC_DIALACCADDODsel As String
    Private _EEC_DIALACCADDOSsel As String
    ''' <summary>
    ''' The DIALOD and DIALOS groups each hold DV, NV and sel strings. Like the other sel fields,
    ''' the sel string is set apart from DV and NV.
    ''' </summary>
    Private _EEC_DIALODDV As String
    Private _EEC_DIALODNV As String
    Private _EEC_DIALODsel As String
    Private _EEC_DIALOSDV As String
    Private _EEC_DIALOSNV As String
    Private _EEC_DIALOSsel As String
    ''' <summary>
    ''' The DIAL service and comment strings are separate from _Service and _Comment at the top of
    ''' the class.
    ''' </summary>
    Private _EEC_DIALService As String
    Private _EEC_DIALcomment As String
    ''' <summary>
    ''' Six strings, sph, cyl and axis for OD and OS. They are separate from the _arm fields near
    ''' the top and from the ...11 arm fields further down, and nothing copies between the sets.
    ''' </summary>
    Private _EEC_DialArmSphOD As String
    Private _EEC_DialArmCylOD As String
    Private _EEC_DialArmSphOS As String
    Private _EEC_DialArmCylOS As String
    Private _EEC_DialArmAxisOD As String
    Private _EEC_DialArmAxisOS As String
    ''' <summary>
    ''' Starts as "" in the constructor, while EEN_ACONST starts at 0. A fresh record therefore
    ''' shows two different "empty" forms for related values.
    ''' </summary>
    Private _EEC_AConstplus As String
    ''' <summary>
    ''' These Integer fields are separate from the string fields _EEC_schirmerR and _EEC_schirmerL.
    ''' A value written to one is not seen in the other.
    ''' </summary>
    Private _EEN_SchimerTestOD As Integer
    ''' <summary>
    ''' Integer partner of EEN_SchimerTestOD, starting at 0. The names are used here exactly as
    ''' declared.
    ''' </summary>
    Private _EEN_SchimerTestOS As Integer
    ''' <summary>
    ''' The ConealSens pair is two strings for OD and OS, each "" after New().
    ''' </summary>
    Private _EEC_ConealSensOD As String
    Private _EEC_ConealSensOS As String
    Private _EEC_TonoOM As String
    Private _EEC_TonoCT As String
    ''' <summary>
    ''' Doubles that start at 0, unlike the string Tono fields around them.
    ''' </summary>
    Private _EEN_TonoNPC As Double
    ''' <summary>
    ''' A Double like EEN_TonoNPC, starting at 0. The Tono strings beside it start at "" instead.
    ''' </summary>
    Private _EEN_TonoNPL As Double
    ''' <summary>
    ''' Free-text comment for the Tono group, stored apart from every other comment field.
    ''' </summary>
    Private _EEC_TonoComments As String
    Private _EEC_ContraSensOD As String
    Private _EEC_ContraSensOS As String
    Private _EEC_ConfrontOD As String
    Private _EEC_ConfrontOS As String
    ''' <summary>
    ''' In this upper-case run the side letter is a prefix (L..., R...), while most fields elsewhere
    ''' end in R or L. Code that maps sides by suffix will miss these names.
    ''' </summary>
    Private _EEC_LANTESEGMENT As String
    Private _EEC_RANTESEGMENT As String
    Private _EEC_LEFTLENS As String
    Private _EEC_RIGHTLENS As String
    Private _EEC_LEXTRAOCMOVEMENT As String
    Private _EEC_REXTRAOCMOVEMENT As String
    ''' <summary>
    ''' Dilated and undilated findings are four separate strings, one per side and state.
    ''' </summary>
    Private _EEC_LFUNEXAMDILATED As String
    Private _EEC_RFUNEXAMDILATED As String
    Private _EEC_LFUNEXAMUNDILATED As String
    Private _EEC_RFUNEXAMUNDILATED As String
    Private _EEC_LINDIRCTOPH As String
    Private _EEC_RINDIRCTOPH As String
    Private _EEC_LGONIOSCOPY As String
    Private _EEC_RGONIOSCOPY As String
    Private _EEC_AnteriorChambR As String
    Private _EEC_AnteriorChambL As String
    Private _EEC_CorneaR As String
    Private _EEC_CorneaL As String
    ''' <summary>
    ''' A plain string. Any set of allowed values lives with whoever writes and reads it.
    ''' </summary>
    Private _EEC_pgtype As String
    Private _EEC_dry As String
    ''' <summary>
    ''' _EEC_dialted and _EEC_dialated are two distinct fields that differ by one letter. Reading or
    ''' writing the wrong one silently uses the other value.
    ''' </summary>
    Private _EEC_dialted As String
    ''' <summary>
    ''' ATTR and ATTL form the R/L pair here. The trailing R and L are part of the names as
    ''' declared.
    ''' </summary>
    Private _EEC_ATTR As String
    Private _EEC_ATTL As String
    ''' <summary>
    ''' A third set of arm strings, apart from _armSphR and _EEC_DialArmSphOD. The R side is named
    ''' armSphR11 but the L side spharmL11, so the partner cannot be found by swapping the last
    ''' letter.
    ''' </summary>
    Private _EEC_armSphR11 As String
    Private _EEC_spharmL11 As String
    Private _EEC_cylarmR11 As String
    Private _EEC_cylarmL11 As String
    Private _EEC_axisarmR11 As String
    Private _EEC_axisarmL11 As String
    ''' <summary>
    ''' In the R group from spDA to dialacctR, most names carry no R, while the L group adds L
    ''' (sphDAL, cylDAL, ...). The R sph field is spDA, not sphDA.
    ''' </summary>
    Private _EEC_spDA As String
    Private _EEC_cylDA As String
    Private _EEC_pwrDA As String
    ''' <summary>
    ''' dialaccR and dialacctR are two different fields that differ by one letter. Both are set to
    ''' "" in the constructor.
    ''' </summary>
    Private _EEC_dialaccR As String
    Private _EEC_addDA As String
    Private _EEC_dialacctR As String
    Private _EEC_sphDAL As String
    Private _EEC_cylDAL As String
    Private _EEC_pwrDAL As String
    Private _EEC_dialaccL As String
    Private _EEC_addDAL As String
    Private _EEC_dialacctL As String
    ''' <summary>
    ''' Eight numbered slots per side are stored as separate fields, not as an array. Adding a slot
    ''' takes a new field, a line in the constructor and a new property, or the new field starts as
    ''' Nothing.
    ''' </summary>
    Private _EEC_RetinoR1 As String
    ''' <summary>
    ''' Second R slot. All sixteen Retino slots, R1 to R8 and L1 to L8, are assigned "" in New().
    ''' </summary>
    Private _EEC_RetinoR2 As String
    Private _EEC_RetinoR3 As String
    Private _EEC_RetinoR4 As String
    Private _EEC_RetinoR5 As String
    Private _EEC_RetinoR6 As String
    Private _EEC_RetinoR7 As String
    Private _EEC_RetinoR8 As String
    Private _EEC_RetinoL1 As String
    Private _EEC_RetinoL2 As String
    Private _EEC_RetinoL3 As String
    Private _EEC_RetinoL4 As String
    Private _EEC_RetinoL5 As String
    Private _EEC_RetinoL6 As String
    Private _EEC_RetinoL7 As String
    Private _EEC_RetinoL8 As String
    ''' <summary>
    ''' Four strings: OD, OS and an ADD value for each side, all "" after New().
    ''' </summary>
    Private _EEC_DRYACCEPTANCEOD As String
    Private _EEC_DRYACCEPTANCEOS As String
    Private _EEC_DRYACCEPTANCEADDOD As String
    Private _EEC_DRYACCEPTANCEADDOS As String
    ''' <summary>
    ''' K readings are split into m, dio and axis strings per side. A missing L suffix marks the
    ''' other side, so the unsuffixed fields are not shared.
    ''' </summary>
    Private _EEC_k1m As String
    ''' <summary>
    ''' The K strings come in groups of m, dio and axis. k1 and k2 each have an unsuffixed set and
    ''' an L set.
    ''' </summary>
    Private _EEC_k1dio As String
    Private _EEC_k1axis As String
    Private _EEC_k1mL As String
    Private _EEC_k1dioL As String
    Private _EEC_k1axisL As String
    Private _EEC_k2m As String
    Private _EEC_k2dio As String
    Private _EEC_k2axis As String
    Private _EEC_k2mL As String
    Private _EEC_k2dioL As String
    Private _EEC_k2axisL As String
    ''' <summary>
    ''' Uses the same side convention as the K fields: no suffix for one side, L for the other.
    ''' </summary>
    Private _EEC_cylpwr As String
    Private _EEC_cylaxis As String
    Private _EEC_cylpwrL As String
    Private _EEC_cylaxisL As String
    ''' <summary>
    ''' RAM, POT and POPUDiameter each come as an OD/OS pair of strings.
    ''' </summary>
    Private _EEC_RAMOD As String
    Private _EEC_RAMOS As String
    Private _EEC_POTOD As String
    Private _EEC_POTOS As String
    Private _EEC_POPUDiameterOD As String
    Private _EEC_POPUDiameterOS As String
    ''' <summary>
    ''' Two pairs, pachymetryOD/OS and pachymetryCOD/COS, stored separately. The C pair is not
    ''' computed from the plain pair.
    ''' </summary>
    Private _EEC_pachymetryOD As String
    Private _EEC_pachymetryOS As String
    Private _EEC_pachymetryCOD As String
    Private _EEC_pachymetryCOS As String
    Private _EEC_syringingOD As String
    Private _EEC_syringingOS As String
    Private _EEC_amslerOD As String
    Private _EEC_amslerOS As String
    ''' <summary>
    ''' A comment string of its own, separate from _Comment, _EEC_DIALcomment and the group-specific
    ''' comments.
    ''' </summary>
    Private _EEC_prelcomment As String
    Private _EEC_SlitLampR As String
    Private _EEC_SlitLampL As String
    ''' <summary>
    ''' Declared next to _EEC_undialated, which is the paired string for the other state.
    ''' </summary>
    Private _EEC_dialated As String
    Private _EEC_undialated As String
    Private _EEC_OphthalmologyDR As String
    Private _EEC_OphthalmologyDL As String
    ''' <summary>
    ''' One string for both sides. Cover test, npc and the synap ADD/ABD fields nearby are likewise
    ''' not split by side.
    ''' </summary>
    Private _EEC_CornealReflex As String
    Private _EEC_covertestdis As String
    Private _EEC_covertestnear As String
    Private _EEC_npcrcvrypoint As String
    ''' <summary>
    ''' The npa, blur and clr fields each come as an R/L pair of strings.
    ''' </summary>
    Private _EEC_npaR As String
    Private _EEC_npaL As String
    Private _EEC_blurR As String
    Private _EEC_blurL As String
    Private _EEC_clrR As String
    Private _EEC_clrL As String
    Private _EEC_synapFR As String
    Private _EEC_synapFL As String
    ''' <summary>
    ''' An Integer that starts at 0, in contrast to the synap string fields on either side of it.
    ''' </summary>
    Private _EEN_smp As Integer
    ''' <summary>
    ''' ADD and ABD are two strings stored beside the synap R/L pair, with the Integer EEN_smp
    ''' declared between them.
    ''' </summary>
    Private _EEC_synapADD As String
    Private _EEC_synapABD As String
    ''' <summary>
    ''' Both _EEN_fusion and _EEN_Stereopsis are Integers that start at 0, so an absent result reads
    ''' as 0.
    ''' </summary>
    Private _EEN_fusion As Integer
    ''' <summary>
    ''' Partner of EEN_fusion. It is an Integer, so text such as "40 sec" cannot be stored here and
    ''' the caller must reduce it to a whole number first.
    ''' </summary>
    Private _EEN_Stereopsis As Integer
    ''' <summary>
    ''' Fly test and random test each have an R/L pair of strings, while the pbct and worth-dot
    ''' fields are not split by side.
    ''' </summary>
    Private _EEC_flytestR As String
    Private _EEC_flytestL As String
    Private _EEC_randomR As String
    Private _EEC_randomL As String
    Private _EEC_pbctDis As String
    Private _EEC_pbctNear As String
    Private _EEC_worthdot As String
    ''' <summary>
    ''' The extroc slots follow the same eight-per-side layout as the Retino slots. The same rule
    ''' applies when adding a slot.
    ''' </summary>
    Private _EEC_extrocR1 As String
    ''' <summary>
    ''' Second R slot of the extroc group. It is separate from the Retino slot of the same number.
    ''' </summary>
    Private _EEC_extrocR2 As String
    Private _EEC_extrocR3 As String
    Private _EEC_extrocR4 As String
    Private _EEC_extrocR5 As String
    Private _EEC_extrocR6 As String
    Private _EEC_extrocR7 As String
    Private _EEC_extrocR8 As String
    Private _EEC_extrocL1 As String
    Private _EEC_extrocL2 As String
    Private _EEC_extrocL3 As String
    Private _EEC_extrocL4 As String
    Private _EEC_extrocL5 As String
    Private _EEC_extrocL6 As String
    Private _EEC_extrocL7 As String
    Private _EEC_extrocL8 As String
    ''' <summary>
    ''' The hess chart, orth comment and DIP chart strings are single values for the whole record.
    ''' </summary>
    Private _EEC_hesschart As String
    Private _EEC_orthcmnt As String
    Private _EEC_DIPCHART As String
    ''' <summary>
    ''' A single lens-type string for the record, while brand, base, power and diameter below are
    ''' per side.
    ''' </summary>
    Private _EEC_LENSTYPE As String
    Private _EEC_lenscmp As String
    ''' <summary>
    ''' brnd, base, power and diamtr make one R/L block of eight strings. Matching blocks with soft
    ''' and rosek prefixes follow, and each block is stored separately.
    ''' </summary>
    Private _EEC_brndR As String
    Private _EEC_baseR As String
    Private _EEC_powerR As String
    Private _EEC_diamtrR As String
    Private _EEC_brndL As String
    Private _EEC_baseL As String
    Private _EEC_powerL As String
    Private _EEC_diamtrL As String
    ''' <summary>
    ''' A single string for the record, like wearinghr and typsolution after it.
    ''' </summary>
    Private _EEC_disposibility As String
    Private _EEC_wearinghr As String
    Private _EEC_typsolution As String
    ''' <summary>
    ''' Seven SA strings per side: sph, cyl, pwr, va, subacc, addpwr and addva. R names end in SAR
    ''' except subaccR, so the suffix is not uniform.
    ''' </summary>
    Private _EEC_sphSAR As String
    Private _EEC_cylSAR As String
    Private _EEC_pwrSAR As String
    Private _EEC_vaSAR As String
    Private _EEC_subaccR As String
    Private _EEC_addpwrSAR As String
    Private _EEC_addvaSAR As String
    Private _EEC_sphSAL As String
    Private _EEC_cylSAL As String
    Private _EEC_pwrSAL As String
    Private _EEC_vaSAL As String
    Private _EEC_subaccL As String
    Private _EEC_addpwrSAL As String
    Private _EEC_addvaSAL As String
    ''' <summary>
    ''' An Integer that starts at 0, so "no suggestion chosen" and a stored 0 look the same.
    ''' </summary>
    Private _EEN_lenssug As Integer
    ''' <summary>
    ''' softR and softoricR, with their L partners, are four strings, each set on its own.
    ''' </summary>
    Private _EEC_softR As String
    Private _EEC_softoricR As String
    Private _EEC_softL As String
    Private _EEC_softoricL As String
    Private _EEC_sphtrialR As String
    Private _EEC_cyltrialR As String
    Private _EEC_pwrtrialR As String
    Private _EEC_vatrialR As String
    ''' <summary>
    ''' Sits in the R trial block but ends in OD rather than R. Its L-side partner is _EEC_lensOS.
    ''' </summary>
    Private _EEC_lensOD As String
    Private _EEC_addpwrR As String
    Private _EEC_addvaR As String
    Private _EEC_sphtrialL As String
    Private _EEC_cyltrialL As String
    Private _EEC_pwrtrialL As String
    Private _EEC_vatrialL As String
    Private _EEC_lensOS As String
    Private _EEC_addpwrL As String
    Private _EEC_addvaL As String
    ''' <summary>
    ''' cent, coverage and movement each come as an R/L pair of strings.
    ''' </summary>
    Private _EEC_centR As String
    Private _EEC_centL As String
    Private _EEC_coverageR As String
    Private _EEC_coverageL As String
    Private _EEC_movementR As String
    Private _EEC_movementL As String
    Private _EEC_lenscommnt As String
    ''' <summary>
    ''' Soft-lens brand block, eight strings laid out like the brnd block above but stored
    ''' separately.
    ''' </summary>
    Private _EEC_softbrndR As String
    Private _EEC_softbaseR As String
    Private _EEC_softpowerR As String
    Private _EEC_softdiamtrR As String
    Private _EEC_softbrndL As String
    Private _EEC_softbaseL As String
    Private _EEC_softpowerL As String
    Private _EEC_softdiamtrL As String
    ''' <summary>
    ''' Capitalised RoseK here and rosek in the brand block below. To Visual Basic the case means
    ''' nothing, yet these are different fields with different stems.
    ''' </summary>
    Private _EEC_RoseKcentR As String
    Private _EEC_RoseKcentL As String
    Private _EEC_RoseKstabR As String
    Private _EEC_RoseKstabL As String
    Private _EEC_RoseKmovR As String
    Private _EEC_RoseKmovL As String
    Private _EEC_RoseKstatR As String
    Private _EEC_RoseKstatL As String
    Private _EEC_RoseKcomment As String
    ''' <summary>
    ''' The Over block repeats the SA layout without subacc: sph, cyl, pwr, va, addpwr and addva per
    ''' side.
    ''' </summary>
    Private _EEC_sphOverR As String
    Private _EEC_cylOverR As String
    Private _EEC_pwrOverR As String
    Private _EEC_vaOverR As String
    Private _EEC_addpwroverR As String
    Private _EEC_addvaoverR As String
    Private _EEC_sphOverL As String
    Private _EEC_cylOverL As String
    Private _EEC_pwrOverL As String
    Private _EEC_vaOverL As String
    Private _EEC_addpwroverL As String
    Private _EEC_addvaoverL As String
    ''' <summary>
    ''' The rosek brand block is the third brand/base/power/diameter set, separate from the plain
    ''' and soft blocks.
    ''' </summary>
    Private _EEC_rosekbrndR As String
    Private _EEC_rosekbaseR As String
    Private _EEC_rosekpowerR As String
    Private _EEC_rosekdiamtrR As String
    Private _EEC_rosekbrndL As String
    Private _EEC_rosekbaseL As String
    Private _EEC_rosekpowerL As String
    Private _EEC_rosekdiamtrL As String
    ''' <summary>
    ''' tbut, lissamine and schirmer are per-side string pairs that share one comment field,
    ''' _EEC_dryeyecomment.
    ''' </summary>
    Private _EEC_tbutR As String
    Private _EEC_tbutL As String
    Private _EEC_lissamineR As String
    Private _EEC_lissamineL As String
    ''' <summary>
    ''' A String that accepts any text. The Integer EEN_SchimerTestOD holds separate data.
    ''' </summary>
    Private _EEC_schirmerR As String
    Private _EEC_schirmerL As String
    Private _EEC_dryeyecomment As String
    ''' <summary>
    ''' The ocular-diagnosis pair is two strings. Mobility, patient need and the trial fields below
    ''' are single values.
    ''' </summary>
    Private _EEC_oculardiagR As String
    Private _EEC_oculardiagL As String
    Private _EEC_mobility As String
    Private _EEC_patientneed As String
    Private _EEC_trialdis As String
    Private _EEC_trialnear As String
    Private _EEC_finalpres As String
    ''' <summary>
    ''' The lva dispensed and lva comment fields are single strings for the record.
    ''' </summary>
    Private _EEC_lvadispened As String
    Private _EEC_lvacomments As String
    ''' <summary>
    ''' height, width, mrd1, mrd2 and lps each come as an R/L string pair, so none of them is parsed
    ''' into a number.
    ''' </summary>
    Private _EEC_heightR As String
    Private _EEC_heightL As String
    Private _EEC_widthR As String
    Private _EEC_widthL As String
    ''' <summary>
    ''' mrd1 and mrd2 are separate pairs. A reader must not take one as the other because only the
    ''' digit differs.
    ''' </summary>
    Private _EEC_mrd1R As String
    Private _EEC_mrd1L As String
    Private _EEC_mrd2R As String
    Private _EEC_mrd2L As String
    Private _EEC_lpsR As String
    Private _EEC_lpsL As String
    Private _EEC_contrastsensR As String
    Private _EEC_contrastsensL As String
    ''' <summary>
    ''' A String pair. It is separate from the Integers EEN_COLORVISIONRE and EEN_COLORVISIONLE.
    ''' </summary>
    Private _EEC_colourvisionR As String
    Private _EEC_colourvisionL As String
    Private _EEC_eomR As String
    Private _EEC_eomL As String
    ''' <summary>
    ''' Hertel and pupil-reaction values follow the same R/L string layout.
    ''' </summary>
    Private _EEC_hertelexopthR As String
    Private _EEC_hertelexopthL As String
    Private _EEC_pupilReacR As String
    ''' <summary>
    ''' The last field the constructor sets. A String field declared after this one starts as
    ''' Nothing unless a matching line is added to New().
    ''' </summary>
    Private _EEC_pupilReacL As String
    ''' <summary>
    ''' Not set in the constructor, so this stays Nothing until assigned.
    ''' </summary>
    Private _IPNo As String
#End Region
    ''' <summary>
    ''' Sets the String fields to "" so that a new record can have Length, Trim or comparisons
    ''' called on them without a NullReferenceException. The fields skipped here keep their .NET
    ''' defaults: Nothing for the identity strings, 0 for numbers and DateTime.MinValue for dates.
    ''' </summary>
    Public Sub New()

        ' A record built without an explicit patient type carries the code "O", not Nothing.
        _Pat_type = "O"
        ' Visual Basic runs the base class's parameterless constructor before the first statement
        ' here, because no MyBase.New call is written. The String fields are then set one at a
        ' time. A String field left out of this list starts as Nothing, which is why the identity
        ' strings and _IPNo are Nothing on a new record while the measurement strings are "".
        _sphdvL_sign = ""
        _sphdvL_value = ""
        _sphdvR_sign = ""
        _sphdvR_value = ""
        _sphnvL_sign = ""
        _sphnvL_value = ""
        _sphnvR_sign = ""
        _sphnvR_value = ""
        _cyldvL_sign = ""
        _cyldvL_value = ""
        _cyldvR_sign = ""
        _cyldvR_value = ""
        _cylnvL_sign = ""
        _cylnvL_value = ""
        _cylnvR_sign = ""
        _cylnvR_value = ""
        ' The axis and vision strings are set here, before the prescription extras, following the
        ' order of the field list.
        _AxisDVL = ""
        _AxisNVL = ""
        _AxisDVR = ""
        _AxisNVR = ""
        _visionDVR = ""
        _visionDVL = ""
        _visionNVR = ""
        _visionNVL = ""
        ' Clears the five prescription extras. Without these lines they would read Nothing instead
        ' of "" on a new record.
        _IncrFactor = ""
        _Bifical = ""
        _IPD = ""
        _Tint = ""
        _Advice = ""
        ' Start of the arm, Pgp, duration, Uav and Aidedav assignments. Every one of these String
        ' fields is listed, so none of them starts as Nothing.
        _armSphR = ""
        _armSphL = ""
        _armCylR = ""
        _armCylL = ""
        _armAxisR = ""
        _armAxisL = ""
        _PgpSphR = ""
        _PgpSphL = ""
        _PgpAxisR = ""
        _PgpAxisL = ""
        _PgpCylR = ""
        _PgpCylL = ""
        _PgpVisionR = ""
        _PgpVisionL = ""
        _PgpAddR = ""
        _PgpAddL = ""
        _PgpAddVisionL = ""
        _PgpAddVisionR = ""
        ' Both duration halves start as "", so a record that never had a duration shows "" in both
        ' rather than one Nothing and one "".
        _PgDurationtxt = ""
        _PgDurationddl = ""
        _UavSPhR = ""
        _UavSphL = ""
        _UavCylR = ""
        _UavCylL = ""
        _UavPhR = ""
        _UavPhL = ""
        _AidedavSPhR = ""
        _AidedavSphL = ""
        _AidedavCylR = ""
        _AidedavCylL = ""
        _AidedavPhR = ""
        _AidedavPhL = ""
        ' Clears the one unsplit drug string between the Aidedav and Subc blocks.
        _Drug = ""
        _SubcSphR = ""
        _SubcSphL = ""
        _SubcAxisR = ""
        _SubcAxisL = ""
        _SubcCylR = ""
        _SubcCylL = ""
        _SubcVisionR = ""
        _SubcVisionL = ""
        _SubcAddR = ""
        _SubcAddL = ""
        _SubcAddVisionL = ""
        _SubcAddVisionR = ""
        _PmtSphR = ""
        _PmtSphL = ""
        _PmtAxisR = ""
        _PmtAxisL = ""
        _PmtCylR = ""
        _PmtCylL = ""
        _PmtVisionR = ""
        _PmtVisionL = ""
        _PmtAddR = ""
        _PmtAddL = ""
        _PmtAddVisionL = ""
        _PmtAddVisionR = ""
        _AccSphR = ""
        _AccSphL = ""
        _AccAxisR = ""
        _AccAxisL = ""
        _AccCylR = ""
        _AccCylL = ""
        _AccVisionR = ""
        _AccVisionL = ""
        _AccAddR = ""
        _AccAddL = ""
        _AccAddVisionL = ""
        _AccAddVisionR = ""
        _IopNctR = ""
        _IopNctL = ""
        _IopVisionR = ""
        _IopVisionL = ""
        _IopSphR = ""
        _IopSphL = ""
        _IopsphVisionR = ""
        _IopsphVisionL = ""
        _IopAtR = ""
        _IopAtL = ""
        _IopAtVisionR = ""
        _IopAtVisionL = ""
        _RetinoRH = ""
        _RetinoRV = ""
        _RetinoLH = ""
        _RetinoLV = ""
        ' Service and Comment are cleared here, ahead of the CTest, OMove and PReaction pairs.
        _Service = ""
        _Comment = ""
        _CTestR = ""
        _CtestL = ""
        _OMoveR = ""
        _OMoveL = ""
        _PReactionR = ""
        _PReactionL = ""
        ' A new record starts with status "P" while its bill and delivery fields are empty. A
        ' status code is therefore present before any billing or delivery data exists.
        _status = "P"
        ' The bill and delivery strings start empty, while status has already been given a code
        ' above.
        _billremark = ""
        _billuscode = ""
        _deliveredremark = ""
        _delivereduscode = ""
        ' The EEN_ numeric fields between the status block and here are skipped on purpose, since
        ' they already default to 0.
        _EEC_PCIOLPRE = ""
        _EEC_PCIOLPLE = ""
        _EEC_ACIOLPRE = ""
        _EEC_ACIOLPLE = ""
        ' Sets the string form of the constant to "". EEN_ACONST keeps its 0 because it is not
        ' assigned here.
        _EEC_ACONSTRE = ""
        _EEC_DIALWetretODV = ""
        _EEC_DIALWetretODH = ""
        _EEC_DIALWetretOSV = ""
        _EEC_DIALWetretOSH = ""
        _EEC_DIALSubjODSPH = ""
        _EEC_DIALSubjOSSPH = ""
        _EEC_DIALSubjODCYL = ""
        _EEC_DIALSubjOSCYL = ""
        _EEC_DIALSubjODAxis = ""
        _EEC_DIALSubjOSAxis = ""
        _EEC_DIALSubjADDOD = ""
        _EEC_DIALSubjADDOS = ""
        _EEC_DIALPMTODSPH = ""
        _EEC_DIALPMTOSSPH = ""
        _EEC_DIALPMTODCYL = ""
        _EEC_DIALPMTOSCYL = ""
        _EEC_DIALPMTODAxis = ""
        _EEC_DIALPMTOSAxis = ""
        _EEC_DIALPMTADDOD = ""
        _EEC_DIALPMTADDOS = ""
        _EEC_DIALACCODSPH = ""
        _EEC_DIALACCOSSPH = ""
        _EEC_DIALACCODCYL = ""
        _EEC_DIALACCOSCYL = ""
        _EEC_DIALACCODAxis = ""
        _EEC_DIALACCOSAxis = ""
        _EEC_DIALACCADDOD = ""
        _EEC_DIALACCADDOS = ""
        ' Clears the twelve Subj, PMT and ACC sel strings, so each selection reads "" until a
        ' caller sets it.
        _EEC_DIALSubjODSel = ""
        _EEC_DIALSubjOSsel = ""
        _EEC_DIALSubjADDODSel = ""
        _EEC_DIALSubjADDOSSel = ""
        _EEC_DIALPMTODsel = ""
        _EEC_DIALPMTOSsel = ""
        _EEC_DIALPMTADDODsel = ""
        _EEC_DIALPMTADDOSsel = ""
        _EEC_DIALACCODsel = ""
        _EEC_DIALACCOSsel = ""
        _EEC_DIALACCADDODsel = ""
        _EEC_DIALACCADDOSsel = ""
        _EEC_DIALODDV = ""
        _EEC_DIALODNV = ""
        _EEC_DIALODsel = ""
        _EEC_DIALOSDV = ""
        _EEC_DIALOSNV = ""
        _EEC_DIALOSsel = ""
        _EEC_DIALService = ""
        _EEC_DIALcomment = ""
        _EEC_DialArmSphOD = ""
        _EEC_DialArmCylOD = ""
        _EEC_DialArmSphOS = ""
        _EEC_DialArmCylOS = ""
        _EEC_DialArmAxisOD = ""
        _EEC_DialArmAxisOS = ""
        ' Last string before the Schimer Integers in the field list. Those Integers and the Tono
        ' Doubles are skipped, so they keep 0.
        _EEC_AConstplus = ""
        _EEC_ConealSensOD = ""
        _EEC_ConealSensOS = ""
        _EEC_TonoOM = ""
        _EEC_TonoCT = ""
        _EEC_TonoComments = ""
        _EEC_ContraSensOD = ""
        _EEC_ContraSensOS = ""
        _EEC_ConfrontOD = ""
        _EEC_ConfrontOS = ""
        _EEC_LANTESEGMENT = ""
        _EEC_RANTESEGMENT = ""
        _EEC_LEFTLENS = ""
        _EEC_RIGHTLENS = ""
        _EEC_LEXTRAOCMOVEMENT = ""
        _EEC_REXTRAOCMOVEMENT = ""
        _EEC_LFUNEXAMDILATED = ""
        _EEC_RFUNEXAMDILATED = ""
        _EEC_LFUNEXAMUNDILATED = ""
        _EEC_RFUNEXAMUNDILATED = ""
        _EEC_LINDIRCTOPH = ""
        _EEC_RINDIRCTOPH = ""
        _EEC_LGONIOSCOPY = ""
        _EEC_RGONIOSCOPY = ""
        _EEC_AnteriorChambR = ""
        _EEC_AnteriorChambL = ""
        _EEC_CorneaR = ""
        _EEC_CorneaL = ""
        _EEC_pgtype = ""
        _EEC_dry = ""
        ' Only _EEC_dialted is set here. _EEC_dialated gets its own assignment further down, and
        ' both lines are needed for each property to read "" rather than Nothing.
        _EEC_dialted = ""
        _EEC_ATTR = ""
        _EEC_ATTL = ""
        _EEC_armSphR11 = ""
        _EEC_spharmL11 = ""
        _EEC_cylarmR11 = ""
        _EEC_cylarmL11 = ""
        _EEC_axisarmR11 = ""
        _EEC_axisarmL11 = ""
        _EEC_spDA = ""
        _EEC_cylDA = ""
        _EEC_pwrDA = ""
        _EEC_dialaccR = ""
        _EEC_addDA = ""
        _EEC_dialacctR = ""
        _EEC_sphDAL = ""
        _EEC_cylDAL = ""
        _EEC_pwrDAL = ""
        _EEC_dialaccL = ""
        _EEC_addDAL = ""
        _EEC_dialacctL = ""
        ' All sixteen Retino slots are assigned one after another. Leaving one out would make that
        ' single slot read Nothing while its neighbours read "".
        _EEC_RetinoR1 = ""
        _EEC_RetinoR2 = ""
        _EEC_RetinoR3 = ""
        _EEC_RetinoR4 = ""
        _EEC_RetinoR5 = ""
        _EEC_RetinoR6 = ""
        _EEC_RetinoR7 = ""
        _EEC_RetinoR8 = ""
        _EEC_RetinoL1 = ""
        _EEC_RetinoL2 = ""
        _EEC_RetinoL3 = ""
        _EEC_RetinoL4 = ""
        _EEC_RetinoL5 = ""
        _EEC_RetinoL6 = ""
        _EEC_RetinoL7 = ""
        _EEC_RetinoL8 = ""
        _EEC_DRYACCEPTANCEOD = ""
        _EEC_DRYACCEPTANCEOS = ""
        _EEC_DRYACCEPTANCEADDOD = ""
        _EEC_DRYACCEPTANCEADDOS = ""
        ' The K fields are cleared in the same order they are declared: m, dio and axis for each
        ' side and reading.
        _EEC_k1m = ""
        _EEC_k1dio = ""
        _EEC_k1axis = ""
        _EEC_k1mL = ""
        _EEC_k1dioL = ""
        _EEC_k1axisL = ""
        _EEC_k2m = ""
        _EEC_k2dio = ""
        _EEC_k2axis = ""
        _EEC_k2mL = ""
        _EEC_k2dioL = ""
        _EEC_k2axisL = ""
        _EEC_cylpwr = ""
        _EEC_cylaxis = ""
        _EEC_cylpwrL = ""
        _EEC_cylaxisL = ""
        _EEC_RAMOD = ""
        _EEC_RAMOS = ""
        _EEC_POTOD = ""
        _EEC_POTOS = ""
        _EEC_POPUDiameterOD = ""
        _EEC_POPUDiameterOS = ""
        _EEC_pachymetryOD = ""
        _EEC_pachymetryOS = ""
        _EEC_pachymetryCOD = ""
        _EEC_pachymetryCOS = ""
        _EEC_syringingOD = ""
        _EEC_syringingOS = ""
        _EEC_amslerOD = ""
        _EEC_amslerOS = ""
        _EEC_prelcomment = ""
        _EEC_SlitLampR = ""
        _EEC_SlitLampL = ""
        ' Assignment for _EEC_dialated, separate from the _EEC_dialted line above. It clears the
        ' dilated and undilated pair together.
        _EEC_dialated = ""
        _EEC_undialated = ""
        _EEC_OphthalmologyDR = ""
        _EEC_OphthalmologyDL = ""
        _EEC_CornealReflex = ""
        _EEC_covertestdis = ""
        _EEC_covertestnear = ""
        _EEC_npcrcvrypoint = ""
        _EEC_npaR = ""
        _EEC_npaL = ""
        _EEC_blurR = ""
        _EEC_blurL = ""
        _EEC_clrR = ""
        _EEC_clrL = ""
        _EEC_synapFR = ""
        _EEC_synapFL = ""
        _EEC_synapADD = ""
        _EEC_synapABD = ""
        _EEC_flytestR = ""
        _EEC_flytestL = ""
        _EEC_randomR = ""
        _EEC_randomL = ""
        _EEC_pbctDis = ""
        _EEC_pbctNear = ""
        _EEC_worthdot = ""
        ' The sixteen extroc slots are cleared here. EEN_smp, EEN_fusion and EEN_Stereopsis,
        ' declared around the synap fields, are skipped and keep 0.
        _EEC_extrocR1 = ""
        _EEC_extrocR2 = ""
        _EEC_extrocR3 = ""
        _EEC_extrocR4 = ""
        _EEC_extrocR5 = ""
        _EEC_extrocR6 = ""
        _EEC_extrocR7 = ""
        _EEC_extrocR8 = ""
        _EEC_extrocL1 = ""
        _EEC_extrocL2 = ""
        _EEC_extrocL3 = ""
        _EEC_extrocL4 = ""
        _EEC_extrocL5 = ""
        _EEC_extrocL6 = ""
        _EEC_extrocL7 = ""
        _EEC_extrocL8 = ""
        _EEC_hesschart = ""
        _EEC_orthcmnt = ""
        _EEC_DIPCHART = ""
        _EEC_LENSTYPE = ""
        _EEC_lenscmp = ""
        _EEC_brndR = ""
        _EEC_baseR = ""
        _EEC_powerR = ""
        _EEC_diamtrR = ""
        _EEC_brndL = ""
        _EEC_baseL = ""
        _EEC_powerL = ""
        _EEC_diamtrL = ""
        _EEC_disposibility = ""
        _EEC_wearinghr = ""
        _EEC_typsolution = ""
        _EEC_sphSAR = ""
        _EEC_cylSAR = ""
        _EEC_pwrSAR = ""
        _EEC_vaSAR = ""
        _EEC_subaccR = ""
        _EEC_addpwrSAR = ""
        _EEC_addvaSAR = ""
        _EEC_sphSAL = ""
        _EEC_cylSAL = ""
        _EEC_pwrSAL = ""
        _EEC_vaSAL = ""
        _EEC_subaccL = ""
        _EEC_addpwrSAL = ""
        _EEC_addvaSAL = ""
        _EEC_softR = ""
        _EEC_softoricR = ""
        _EEC_softL = ""
        _EEC_softoricL = ""
        _EEC_sphtrialR = ""
        _EEC_cyltrialR = ""
        _EEC_pwrtrialR = ""
        _EEC_vatrialR = ""
        _EEC_lensOD = ""
        _EEC_addpwrR = ""
        _EEC_addvaR = ""
        _EEC_sphtrialL = ""
        _EEC_cyltrialL = ""
        _EEC_pwrtrialL = ""
        _EEC_vatrialL = ""
        _EEC_lensOS = ""
        _EEC_addpwrL = ""
        _EEC_addvaL = ""
        _EEC_centR = ""
        _EEC_centL = ""
        _EEC_coverageR = ""
        _EEC_coverageL = ""
        _EEC_movementR = ""
        _EEC_movementL = ""
        _EEC_lenscommnt = ""
        _EEC_softbrndR = ""
        _EEC_softbaseR = ""
        _EEC_softpowerR = ""
        _EEC_softdiamtrR = ""
        _EEC_softbrndL = ""
        _EEC_softbaseL = ""
        _EEC_softpowerL = ""
        _EEC_softdiamtrL = ""
        _EEC_RoseKcentR = ""
        _EEC_RoseKcentL = ""
        _EEC_RoseKstabR = ""
        _EEC_RoseKstabL = ""
        _EEC_RoseKmovR = ""
        _EEC_RoseKmovL = ""
        _EEC_RoseKstatR = ""
        _EEC_RoseKstatL = ""
        _EEC_RoseKcomment = ""
        _EEC_sphOverR = ""
        _EEC_cylOverR = ""
        _EEC_pwrOverR = ""
        _EEC_vaOverR = ""
        _EEC_addpwroverR = ""
        _EEC_addvaoverR = ""
        _EEC_sphOverL = ""
        _EEC_cylOverL = ""
        _EEC_pwrOverL = ""
        _EEC_vaOverL = ""
        _EEC_addpwroverL = ""
        _EEC_addvaoverL = ""
        _EEC_rosekbrndR = ""
        _EEC_rosekbaseR = ""
        _EEC_rosekpowerR = ""
        _EEC_rosekdiamtrR = ""
        _EEC_rosekbrndL = ""
        _EEC_rosekbaseL = ""
        _EEC_rosekpowerL = ""
        _EEC_rosekdiamtrL = ""
        _EEC_tbutR = ""
        _EEC_tbutL = ""
        _EEC_lissamineR = ""
        _EEC_lissamineL = ""
        ' The Schirmer strings start as "" while the Integer Schimer fields start at 0, so the two
        ' forms differ on a new record.
        _EEC_schirmerR = ""
        _EEC_schirmerL = ""
        _EEC_dryeyecomment = ""
        _EEC_oculardiagR = ""
        _EEC_oculardiagL = ""
        _EEC_mobility = ""
        _EEC_patientneed = ""
        _EEC_trialdis = ""
        _EEC_trialnear = ""
        _EEC_finalpres = ""
        _EEC_lvadispened = ""
        _EEC_lvacomments = ""
        _EEC_heightR = ""
        _EEC_heightL = ""
        _EEC_widthR = ""
        _EEC_widthL = ""
        _EEC_mrd1R = ""
        _EEC_mrd1L = ""
        _EEC_mrd2R = ""
        _EEC_mrd2L = ""
        _EEC_lpsR = ""
        _EEC_lpsL = ""
        _EEC_contrastsensR = ""
        _EEC_contrastsensL = ""
        ' The colour-vision strings are set to "". The Integer colour-vision fields were skipped
        ' and read 0.
        _EEC_colourvisionR = ""
        _EEC_colourvisionL = ""
        _EEC_eomR = ""
        _EEC_eomL = ""
        _EEC_hertelexopthR = ""
        _EEC_hertelexopthL = ""
        _EEC_pupilReacR = ""
        ' Final assignment. The constructor calls no other method and reads no input, so building
        ' a record has no side effects beyond these fields.
        _EEC_pupilReacL = ""

    End Sub
   
    ''' <summary>
    ''' Returns Nothing until assigned, because the constructor does not set _ptno.
    ''' </summary>
    Public Property ptno As String
        Get
            ' Returns the stored reference as it is. .NET strings are immutable, so a caller
            ' cannot change this record's text through the returned value. Only the setter can.
            Return _ptno
        End Get
        Set(value As String)
            ' Stores whatever it receives, including Nothing, "" or text with spaces, without
            ' trimming. There is no separate clear method. Assigning "" or Nothing is how a caller
            ' empties it.
            _ptno = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned.
    ''' </summary>
    Public Property vsc_slno As String
        Get
            ' A read before any assignment yields Nothing. In Visual Basic, vsc_slno = "" is then
            ' True, while vsc_slno.Length throws.
            Return _vsc_slno
        End Get
        Set(value As String)
            ' Replaces the previous serial outright. No other field, such as VisitSlNo, is updated
            ' with it.
            _vsc_slno = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned.
    ''' </summary>
    Public Property docode As String
        Get
            ' Same Nothing-until-set behaviour as ptno. Callers that build keys by concatenation
            ' get "" for Nothing with the & operator, not an exception.
            Return _docode
        End Get
        Set(value As String)
            ' Stores the value exactly as given. It raises no change event and updates no other
            ' field.
            _docode = value
        End Set
    End Property
    ''' <summary>
    ''' Returns DateTime.MinValue until assigned.
    ''' </summary>
    Public Property eye_date As DateTime
        Get
            ' DateTime is a value type, so the getter hands back a copy. Changing the caller's
            ' variable leaves _eye_date untouched.
            Return _eye_date
        End Get
        Set(value As DateTime)
            ' Stores the whole value, time of day and Kind included. Two values on the same day
            ' but at different times compare unequal, so a caller that wants the date alone should
            ' pass value.Date.
            _eye_date = value
        End Set
    End Property
   
    ''' <summary>
    ''' The setter accepts any string, including Nothing, and replaces the "O" default without any
    ''' check.
    ''' </summary>
    Public Property Pat_type As String
        Get
            ' Reads "O" on a fresh record. After Pat_type = Nothing, a read returns Nothing, not
            ' the default, because the constructor ran only once.
            Return _Pat_type
        End Get
        Set(value As String)
            ' Any text is kept as given. "o" and "O" are different values under Visual Basic's
            ' default binary string comparison.
            _Pat_type = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned.
    ''' </summary>
    Public Property us_code As String
        Get
            ' Returns Nothing until set. The bill and delivery user codes are separate fields that
            ' start as "" instead.
            Return _us_code
        End Get
        Set(value As String)
            ' Stores the value as is, with no check against NSUS_code.
            _us_code = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned. This field is independent of us_code.
    ''' </summary>
    Public Property NSUS_code As String
        Get
            ' Returns the stored reference. Reading it has no side effects, so the order in which
            ' callers read properties does not matter.
            Return _NSUS_code
        End Get
        Set(value As String)
            _NSUS_code = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned.
    ''' </summary>
    Public Property opn_key As String
        Get
            ' A Nothing key reads as "" in Visual Basic string comparisons and concatenation, but
            ' throws on any instance method call.
            Return _opn_key
        End Get
        Set(value As String)
            _opn_key = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned.
    ''' </summary>
    Public Property VisitSlNo As String
        Get
            ' Holds its own serial text. It is not compared or synchronised with vsc_slno.
            Return _VisitSlNo
        End Get
        Set(value As String)
            _VisitSlNo = value
        End Set
    End Property

    ''' <summary>
    ''' Returns DateTime.MinValue until assigned. Nothing ties it to eye_date.
    ''' </summary>
    Public Property VisitDate As DateTime

        Get
            ' Returns a copy of _VisitDate. Two reads with no set in between give the same value.
            Return _VisitDate
        End Get
        Set(value As DateTime)
            ' Accepts any DateTime, including DateTime.MinValue. Assigning MinValue puts the field
            ' back into the state a new record starts in.
            _VisitDate = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned.
    ''' </summary>
    Public Property HospitalCode As String
        Get
            ' Returns Nothing on a new record. A comparison such as HospitalCode = "" in Visual
            ' Basic is True in that case.
            Return _HospitalCode
        End Get
        Set(value As String)
            _HospitalCode = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 until assigned.
    ''' </summary>
    Public Property eye_code As Integer
        Get
            ' Returns a copy of the Integer. Converted to text, a fresh record gives "0", the same
            ' string an entered zero would give.
            Return _eye_code
        End Get
        Set(value As Integer)
            ' Accepts any Integer, negatives included. Range limits have to be applied before the
            ' setter is called.
            _eye_code = value
        End Set
    End Property
    ''' <summary>
    ''' A sign property only holds the sign half. The matching value property must be set
    ''' separately, or the pair stays incomplete.
    ''' </summary>
    Public Property sphdvL_sign As String
        Get
            ' Returns "" on a new record because the constructor set it, not Nothing.
            Return _sphdvL_sign
        End Get
        Set(value As String)
            ' Stores only this sign. The L value and the R pair keep their current text.
            _sphdvL_sign = value
        End Set
    End Property
    ''' <summary>
    ''' The value is a string, so text such as "2.5" is stored as given without parsing or rounding.
    ''' </summary>
    Public Property sphdvL_value As String
        Get
            Return _sphdvL_value
        End Get
        Set(value As String)
            ' A value assigned here is kept even if the sign half is still "", so a half-filled
            ' pair is a normal state for this record.
            _sphdvL_value = value
        End Set
    End Property
    ''' <summary>
    ''' R sign of the first dv pair. It works like sphdvL_sign and is independent of it.
    ''' </summary>
    Public Property sphdvR_sign As String
        Get
            Return _sphdvR_sign
        End Get
        Set(value As String)
            _sphdvR_sign = value
        End Set
    End Property
    ''' <summary>
    ''' R value of the first dv pair, stored apart from the L value above it.
    ''' </summary>
    Public Property sphdvR_value As String
        Get
            Return _sphdvR_value
        End Get
        Set(value As String)
            _sphdvR_value = value
        End Set
    End Property
    Public Property sphnvL_sign As String
        Get
            Return _sphnvL_sign
        End Get
        Set(value As String)
            _sphnvL_sign = value
        End Set
    End Property
    Public Property sphnvL_value As String
        Get
            Return _sphnvL_value
        End Get
        Set(value As String)
            _sphnvL_value = value
        End Set
    End Property
    Public Property sphnvR_sign As String
        Get
            Return _sphnvR_sign
        End Get
        Set(value As String)
            _sphnvR_sign = value
        End Set
    End Property
    Public Property sphnvR_value As String
        Get
            Return _sphnvR_value
        End Get
        Set(value As String)
            _sphnvR_value = value
        End Set
    End Property
    ''' <summary>
    ''' The cyl dv L sign. Like every sign property here, it is a plain String with no restriction
    ''' to "+" or "-".
    ''' </summary>
    Public Property cyldvL_sign As String
        Get
            Return _cyldvL_sign
        End Get
        Set(value As String)
            _cyldvL_sign = value
        End Set
    End Property
    Public Property cyldvL_value As String
        Get
            Return _cyldvL_value
        End Get
        Set(value As String)
            _cyldvL_value = value
        End Set
    End Property
    Public Property cyldvR_sign As String
        Get
            Return _cyldvR_sign
        End Get
        Set(value As String)
            _cyldvR_sign = value
        End Set
    End Property
    Public Property cyldvR_value As String
        Get
            Return _cyldvR_value
        End Get
        Set(value As String)
            _cyldvR_value = value
        End Set
    End Property
    Public Property cylnvL_sign As String
        Get
            Return _cylnvL_sign
        End Get
        Set(value As String)
            _cylnvL_sign = value
        End Set
    End Property
    Public Property cylnvL_value As String
        Get
            Return _cylnvL_value
        End Get
        Set(value As String)
            _cylnvL_value = value
        End Set
    End Property
    Public Property cylnvR_sign As String
        Get
            Return _cylnvR_sign
        End Get
        Set(value As String)
            _cylnvR_sign = value
        End Set
    End Property
    Public Property cylnvR_value As String
        Get
            Return _cylnvR_value
        End Get
        Set(value As String)
            _cylnvR_value = value
        End Set
    End Property
    ''' <summary>
    ''' No range check is made on axis text.
    ''' </summary>
    Public Property AxisDVL As String
        Get
            ' Returns "" on a new record. Parsing belongs to the reader.
            Return _AxisDVL
        End Get
        Set(value As String)
            ' Stores any text, for example "90", "090" or "abc". Integer.TryParse gives 90 for the
            ' first two and False for the third.
            _AxisDVL = value
        End Set
    End Property
    Public Property AxisNVL As String
        Get
            Return _AxisNVL
        End Get
        Set(value As String)
            _AxisNVL = value
        End Set
    End Property
    Public Property AxisDVR As String
        Get
            Return _AxisDVR
        End Get
        Set(value As String)
            _AxisDVR = value
        End Set
    End Property
    Public Property AxisNVR As String
        Get
            Return _AxisNVR
        End Get
        Set(value As String)
            _AxisNVR = value
        End Set
    End Property
    ''' <summary>
    ''' Vision text is returned exactly as stored, including any spaces or letters the writer used.
    ''' </summary>
    Public Property visionDVR As String
        Get
            Return _visionDVR
        End Get
        Set(value As String)
            _visionDVR = value
        End Set
    End Property
    Public Property visionDVL As String
        Get
            Return _visionDVL
        End Get
        Set(value As String)
            _visionDVL = value
        End Set
    End Property
    Public Property visionNVR As String
        Get
            Return _visionNVR
        End Get
        Set(value As String)
            _visionNVR = value
        End Set
    End Property
    Public Property visionNVL As String
        Get
            Return _visionNVL
        End Get
        Set(value As String)
            _visionNVL = value
        End Set
    End Property
    ''' <summary>
    ''' A free string for the record. Nothing in this class reads it to compute any other value.
    ''' </summary>
    Public Property IncrFactor As String
        Get
            Return _IncrFactor
        End Get
        Set(value As String)
            _IncrFactor = value
        End Set
    End Property
    Public Property Bifical As String
        Get
            Return _Bifical
        End Get
        Set(value As String)
            _Bifical = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored text. A numeric IPD has to be parsed by the caller, and "" means nothing
    ''' was entered.
    ''' </summary>
    Public Property IPD As String
        Get
            Return _IPD
        End Get
        Set(value As String)
            _IPD = value
        End Set
    End Property
    Public Property Tint As String
        Get
            Return _Tint
        End Get
        Set(value As String)
            _Tint = value
        End Set
    End Property
    Public Property Advice As String
        Get
            Return _Advice
        End Get
        Set(value As String)
            _Advice = value
        End Set
    End Property
    ''' <summary>
    ''' First of the six arm properties. Each reads and writes only its own field.
    ''' </summary>
    Public Property armSphR As String
        Get
            Return _armSphR
        End Get
        Set(value As String)
            _armSphR = value
        End Set
    End Property
    Public Property armSphL As String
        Get
            Return _armSphL
        End Get
        Set(value As String)
            _armSphL = value
        End Set
    End Property
    Public Property armCylR As String
        Get
            Return _armCylR
        End Get
        Set(value As String)
            _armCylR = value
        End Set
    End Property
    Public Property armCylL As String
        Get
            Return _armCylL
        End Get
        Set(value As String)
            _armCylL = value
        End Set
    End Property
    Public Property armAxisR As String
        Get
            Return _armAxisR
        End Get
        Set(value As String)
            _armAxisR = value
        End Set
    End Property
    Public Property armAxisL As String
        Get
            Return _armAxisL
        End Get
        Set(value As String)
            _armAxisL = value
        End Set
    End Property
    ''' <summary>
    ''' First of the Pgp properties. Pgp values are separate from the Subc, Pmt and Acc values with
    ''' the same suffixes.
    ''' </summary>
    Public Property PgpSphR As String
        Get
            Return _PgpSphR
        End Get
        Set(value As String)
            _PgpSphR = value
        End Set
    End Property
    Public Property PgpSphL As String
        Get
            Return _PgpSphL
        End Get
        Set(value As String)
            _PgpSphL = value
        End Set
    End Property
    Public Property PgpAxisR As String
        Get
            Return _PgpAxisR
        End Get
        Set(value As String)
            _PgpAxisR = value
        End Set
    End Property
    Public Property PgpAxisL As String
        Get
            Return _PgpAxisL
        End Get
        Set(value As String)
            _PgpAxisL = value
        End Set
    End Property
    Public Property PgpCylR As String
        Get
            Return _PgpCylR
        End Get
        Set(value As String)
            _PgpCylR = value
        End Set
    End Property
    Public Property PgpCylL As String
        Get
            Return _PgpCylL
        End Get
        Set(value As String)
            _PgpCylL = value
        End Set
    End Property
    Public Property PgpVisionR As String
        Get
            Return _PgpVisionR
        End Get
        Set(value As String)
            _PgpVisionR = value
        End Set
    End Property
    Public Property PgpVisionL As String
        Get
            Return _PgpVisionL
        End Get
        Set(value As String)
            _PgpVisionL = value
        End Set
    End Property
    Public Property PgpAddR As String
        Get
            Return _PgpAddR
        End Get
        Set(value As String)
            _PgpAddR = value
        End Set
    End Property
    Public Property PgpAddL As String
        Get
            Return _PgpAddL
        End Get
        Set(value As String)
            _PgpAddL = value
        End Set
    End Property
    Public Property PgpAddVisionL As String
        Get
            Return _PgpAddVisionL
        End Get
        Set(value As String)
            _PgpAddVisionL = value
        End Set
    End Property
    Public Property PgpAddVisionR As String
        Get
            Return _PgpAddVisionR
        End Get
        Set(value As String)
            _PgpAddVisionR = value
        End Set
    End Property
    ''' <summary>
    ''' This and PgDurationddl are set independently.
    ''' </summary>
    Public Property PgDurationtxt As String
        Get
            Return _PgDurationtxt
        End Get
        Set(value As String)
            ' Stores the text half alone. The ddl half keeps its value.
            _PgDurationtxt = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the ddl half. It reads "" on a new record even if the text half has been filled.
    ''' </summary>
    Public Property PgDurationddl As String
        Get
            Return _PgDurationddl
        End Get
        Set(value As String)
            _PgDurationddl = value
        End Set
    End Property
    ''' <summary>
    ''' The Uav SPh R value. The Aidedav counterpart is a different property.
    ''' </summary>
    Public Property UavSPhR As String
        Get
            Return _UavSPhR
        End Get
        Set(value As String)
            _UavSPhR = value
        End Set
    End Property
    Public Property UavSphL As String
        Get
            Return _UavSphL
        End Get
        Set(value As String)
            _UavSphL = value
        End Set
    End Property
    Public Property UavCylR As String
        Get
            Return _UavCylR
        End Get
        Set(value As String)
            _UavCylR = value
        End Set
    End Property
    Public Property UavCylL As String
        Get
            Return _UavCylL
        End Get
        Set(value As String)
            _UavCylL = value
        End Set
    End Property
    Public Property UavPhR As String
        Get
            Return _UavPhR
        End Get
        Set(value As String)
            _UavPhR = value
        End Set
    End Property
    Public Property UavPhL As String
        Get
            Return _UavPhL
        End Get
        Set(value As String)
            _UavPhL = value
        End Set
    End Property
    Public Property AidedavSPhR As String
        Get
            Return _AidedavSPhR
        End Get
        Set(value As String)
            _AidedavSPhR = value
        End Set
    End Property
    Public Property AidedavSphL As String
        Get
            Return _AidedavSphL
        End Get
        Set(value As String)
            _AidedavSphL = value
        End Set
    End Property
    Public Property AidedavCylR As String
        Get
            Return _AidedavCylR
        End Get
        Set(value As String)
            _AidedavCylR = value
        End Set
    End Property
    Public Property AidedavCylL As String
        Get
            Return _AidedavCylL
        End Get
        Set(value As String)
            _AidedavCylL = value
        End Set
    End Property
    Public Property AidedavPhR As String
        Get
            Return _AidedavPhR
        End Get
        Set(value As String)
            _AidedavPhR = value
        End Set
    End Property
    Public Property AidedavPhL As String
        Get
            Return _AidedavPhL
        End Get
        Set(value As String)
            _AidedavPhL = value
        End Set
    End Property
    ''' <summary>
    ''' Returns one drug string for the whole record. There is no per-side form.
    ''' </summary>
    Public Property Drug As String
        Get
            Return _Drug
        End Get
        Set(value As String)
            _Drug = value
        End Set
    End Property
    ''' <summary>
    ''' First Subc property, laid out like the Pgp block.
    ''' </summary>
    Public Property SubcSphR As String
        Get
            Return _SubcSphR
        End Get
        Set(value As String)
            _SubcSphR = value
        End Set
    End Property
    Public Property SubcSphL As String
        Get
            Return _SubcSphL
        End Get
        Set(value As String)
            _SubcSphL = value
        End Set
    End Property
    Public Property SubcAxisR As String
        Get
            Return _SubcAxisR
        End Get
        Set(value As String)
            _SubcAxisR = value
        End Set
    End Property
    Public Property SubcAxisL As String
        Get
            Return _SubcAxisL
        End Get
        Set(value As String)
            _SubcAxisL = value
        End Set
    End Property
    Public Property SubcCylR As String
        Get
            Return _SubcCylR
        End Get
        Set(value As String)
            _SubcCylR = value
        End Set
    End Property
    Public Property SubcCylL As String
        Get
            Return _SubcCylL
        End Get
        Set(value As String)
            _SubcCylL = value
        End Set
    End Property
    Public Property SubcVisionR As String
        Get
            Return _SubcVisionR
        End Get
        Set(value As String)
            _SubcVisionR = value
        End Set
    End Property
    Public Property SubcVisionL As String
        Get
            Return _SubcVisionL
        End Get
        Set(value As String)
            _SubcVisionL = value
        End Set
    End Property
    Public Property SubcAddR As String
        Get
            Return _SubcAddR
        End Get
        Set(value As String)
            _SubcAddR = value
        End Set
    End Property
    Public Property SubcAddL As String
        Get
            Return _SubcAddL
        End Get
        Set(value As String)
            _SubcAddL = value
        End Set
    End Property
    Public Property SubcAddVisionL As String
        Get
            Return _SubcAddVisionL
        End Get
        Set(value As String)
            _SubcAddVisionL = value
        End Set
    End Property
    Public Property SubcAddVisionR As String
        Get
            Return _SubcAddVisionR
        End Get
        Set(value As String)
            _SubcAddVisionR = value
        End Set
    End Property
    ''' <summary>
    ''' First Pmt property. Writing here does not change the Subc or Acc block.
    ''' </summary>
    Public Property PmtSphR As String
        Get
            Return _PmtSphR
        End Get
        Set(value As String)
            _PmtSphR = value
        End Set
    End Property
    Public Property PmtSphL As String
        Get
            Return _PmtSphL
        End Get
        Set(value As String)
            _PmtSphL = value
        End Set
    End Property
    Public Property PmtAxisR As String
        Get
            Return _PmtAxisR
        End Get
        Set(value As String)
            _PmtAxisR = value
        End Set
    End Property
    Public Property PmtAxisL As String
        Get
            Return _PmtAxisL
        End Get
        Set(value As String)
            _PmtAxisL = value
        End Set
    End Property
    Public Property PmtCylR As String
        Get
            Return _PmtCylR
        End Get
        Set(value As String)
            _PmtCylR = value
        End Set
    End Property
    Public Property PmtCylL As String
        Get
            Return _PmtCylL
        End Get
        Set(value As String)
            _PmtCylL = value
        End Set
    End Property
    Public Property PmtVisionR As String
        Get
            Return _PmtVisionR
        End Get
        Set(value As String)
            _PmtVisionR = value
        End Set
    End Property
    Public Property PmtVisionL As String
        Get
            Return _PmtVisionL
        End Get
        Set(value As String)
            _PmtVisionL = value
        End Set
    End Property
    Public Property PmtAddR As String
        Get
            Return _PmtAddR
        End Get
        Set(value As String)
            _PmtAddR = value
        End Set
    End Property
    Public Property PmtAddL As String
        Get
            Return _PmtAddL
        End Get
        Set(value As String)
            _PmtAddL = value
        End Set
    End Property
    Public Property PmtAddVisionL As String
        Get
            Return _PmtAddVisionL
        End Get
        Set(value As String)
            _PmtAddVisionL = value
        End Set
    End Property
    Public Property PmtAddVisionR As String
        Get
            Return _PmtAddVisionR
        End Get
        Set(value As String)
            _PmtAddVisionR = value
        End Set
    End Property
    ''' <summary>
    ''' First Acc property, the last of the four sph/axis/cyl/vision/add blocks.
    ''' </summary>
    Public Property AccSphR As String
        Get
            Return _AccSphR
        End Get
        Set(value As String)
            _AccSphR = value
        End Set
    End Property
    Public Property AccSphL As String
        Get
            Return _AccSphL
        End Get
        Set(value As String)
            _AccSphL = value
        End Set
    End Property
    Public Property AccAxisR As String
        Get
            Return _AccAxisR
        End Get
        Set(value As String)
            _AccAxisR = value
        End Set
    End Property
    Public Property AccAxisL As String
        Get
            Return _AccAxisL
        End Get
        Set(value As String)
            _AccAxisL = value
        End Set
    End Property
    Public Property AccCylR As String
        Get
            Return _AccCylR
        End Get
        Set(value As String)
            _AccCylR = value
        End Set
    End Property
    Public Property AccCylL As String
        Get
            Return _AccCylL
        End Get
        Set(value As String)
            _AccCylL = value
        End Set
    End Property
    Public Property AccVisionR As String
        Get
            Return _AccVisionR
        End Get
        Set(value As String)
            _AccVisionR = value
        End Set
    End Property
    Public Property AccVisionL As String
        Get
            Return _AccVisionL
        End Get
        Set(value As String)
            _AccVisionL = value
        End Set
    End Property
    Public Property AccAddR As String
        Get
            Return _AccAddR
        End Get
        Set(value As String)
            _AccAddR = value
        End Set
    End Property
    Public Property AccAddL As String
        Get
            Return _AccAddL
        End Get
        Set(value As String)
            _AccAddL = value
        End Set
    End Property
    Public Property AccAddVisionL As String
        Get
            Return _AccAddVisionL
        End Get
        Set(value As String)
            _AccAddVisionL = value
        End Set
    End Property
    Public Property AccAddVisionR As String
        Get
            Return _AccAddVisionR
        End Get
        Set(value As String)
            _AccAddVisionR = value
        End Set
    End Property
    ''' <summary>
    ''' First of the Iop properties. The stored text is not checked as a number.
    ''' </summary>
    Public Property IopNctR As String
        Get
            Return _IopNctR
        End Get
        Set(value As String)
            _IopNctR = value
        End Set
    End Property
    Public Property IopNctL As String
        Get
            Return _IopNctL
        End Get
        Set(value As String)
            _IopNctL = value
        End Set
    End Property
    Public Property IopVisionR As String
        Get
            Return _IopVisionR
        End Get
        Set(value As String)
            _IopVisionR = value
        End Set
    End Property
    Public Property IopVisionL As String
        Get
            Return _IopVisionL
        End Get
        Set(value As String)
            _IopVisionL = value
        End Set
    End Property
    Public Property IopSphR As String
        Get
            Return _IopSphR
        End Get
        Set(value As String)
            _IopSphR = value
        End Set
    End Property
    Public Property IopSphL As String
        Get
            Return _IopSphL
        End Get
        Set(value As String)
            _IopSphL = value
        End Set
    End Property
    Public Property IopsphVisionR As String
        Get
            Return _IopsphVisionR
        End Get
        Set(value As String)
            _IopsphVisionR = value
        End Set
    End Property
    Public Property IopsphVisionL As String
        Get
            Return _IopsphVisionL
        End Get
        Set(value As String)
            _IopsphVisionL = value
        End Set
    End Property
    Public Property IopAtR As String
        Get
            Return _IopAtR
        End Get
        Set(value As String)
            _IopAtR = value
        End Set
    End Property
    Public Property IopAtL As String
        Get
            Return _IopAtL
        End Get
        Set(value As String)
            _IopAtL = value
        End Set
    End Property
    Public Property IopAtVisionR As String
        Get
            Return _IopAtVisionR
        End Get
        Set(value As String)
            _IopAtVisionR = value
        End Set
    End Property
    Public Property IopAtVisionL As String
        Get
            Return _IopAtVisionL
        End Get
        Set(value As String)
            _IopAtVisionL = value
        End Set
    End Property
    ''' <summary>
    ''' Returns one of the four Retino H/V strings. They are separate from EEC_RetinoR1..L8.
    ''' </summary>
    Public Property RetinoRH As String
        Get
            Return _RetinoRH
        End Get
        Set(value As String)
            _RetinoRH = value
        End Set
    End Property
    Public Property RetinoRV As String
        Get
            Return _RetinoRV
        End Get
        Set(value As String)
            _RetinoRV = value
        End Set
    End Property
    Public Property RetinoLH As String
        Get
            Return _RetinoLH
        End Get
        Set(value As String)
            _RetinoLH = value
        End Set
    End Property
    Public Property RetinoLV As String
        Get
            Return _RetinoLV
        End Get
        Set(value As String)
            _RetinoLV = value
        End Set
    End Property
    ''' <summary>
    ''' Service and Comment accept text of any length. Any length limit belongs to whatever stores
    ''' the record.
    ''' </summary>
    Public Property Service As String
        Get
            Return _Service
        End Get
        Set(value As String)
            ' Accepts text of any length and stores it unchanged, line breaks included.
            _Service = value
        End Set
    End Property
    Public Property Comment As String
        Get
            Return _Comment
        End Get
        Set(value As String)
            ' Replaces the record-wide comment. The group-specific comment fields are untouched.
            _Comment = value
        End Set
    End Property
    ''' <summary>
    ''' CTestR. Its L partner is spelled CtestL. Visual Basic matches the two names without regard
    ''' to case, but reflection lookups do not.
    ''' </summary>
    Public Property CTestR As String
        Get
            Return _CTestR
        End Get
        Set(value As String)
            _CTestR = value
        End Set
    End Property
    Public Property CtestL As String
        Get
            Return _CtestL
        End Get
        Set(value As String)
            _CtestL = value
        End Set
    End Property
    Public Property OMoveR As String
        Get
            Return _OMoveR
        End Get
        Set(value As String)
            _OMoveR = value
        End Set
    End Property
    Public Property OMoveL As String
        Get
            Return _OMoveL
        End Get
        Set(value As String)
            _OMoveL = value
        End Set
    End Property
    Public Property PReactionR As String
        Get
            Return _PReactionR
        End Get
        Set(value As String)
            _PReactionR = value
        End Set
    End Property
    Public Property PReactionL As String
        Get
            Return _PReactionL
        End Get
        Set(value As String)
            _PReactionL = value
        End Set
    End Property
    ''' <summary>
    ''' The setter accepts any code or Nothing and overwrites the "P" default. No transition between
    ''' status values is enforced here.
    ''' </summary>
    Public Property status As String
        Get
            ' Returns "P" on a fresh record. Under Visual Basic's default Option Compare Binary,
            ' status = "p" is False, so the stored case matters.
            Return _status
        End Get
        Set(value As String)
            ' Replaces the code outright. There is no history, so the previous status is lost
            ' unless the caller keeps it.
            _status = value
        End Set
    End Property
    ''' <summary>
    ''' Setting a bill remark or user code does not change status. Callers that need both must set
    ''' both.
    ''' </summary>
    Public Property billremark As String
        Get
            Return _billremark
        End Get
        Set(value As String)
            ' Writes the bill remark only. The bill user code and the delivery fields keep their
            ' values.
            _billremark = value
        End Set
    End Property
    Public Property billuscode As String
        Get
            Return _billuscode
        End Get
        Set(value As String)
            _billuscode = value
        End Set
    End Property
    ''' <summary>
    ''' The delivery fields, like the bill fields, are independent of status.
    ''' </summary>
    Public Property deliveredremark As String
        Get
            Return _deliveredremark
        End Get
        Set(value As String)
            ' Writes the delivery remark only. Status is not moved by this setter.
            _deliveredremark = value
        End Set
    End Property
    Public Property delivereduscode As String
        Get
            Return _delivereduscode
        End Get
        Set(value As String)
            _delivereduscode = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 until assigned. An Integer drops any fractional part given by the caller's
    ''' conversion.
    ''' </summary>
    Public Property EEN_SCHIOTZRE As Integer
        Get
            ' Returns a copy of the Integer, 0 until set.
            Return _EEN_SCHIOTZRE
        End Get
        Set(value As Integer)
            ' Stores any Integer, including negatives, since no range is checked.
            _EEN_SCHIOTZRE = value
        End Set
    End Property
    Public Property EEN_SCHIOTZLE As Integer
        Get
            Return _EEN_SCHIOTZLE
        End Get
        Set(value As Integer)
            _EEN_SCHIOTZLE = value
        End Set
    End Property
    Public Property EEN_DUCTRE As Integer
        Get
            Return _EEN_DUCTRE
        End Get
        Set(value As Integer)
            _EEN_DUCTRE = value
        End Set
    End Property
    Public Property EEN_DUCTLE As Integer
        Get
            Return _EEN_DUCTLE
        End Get
        Set(value As Integer)
            _EEN_DUCTLE = value
        End Set
    End Property
    Public Property EEN_CCTRE As Integer
        Get
            Return _EEN_CCTRE
        End Get
        Set(value As Integer)
            _EEN_CCTRE = value
        End Set
    End Property
    Public Property EEN_CCTLE As Integer
        Get
            Return _EEN_CCTLE
        End Get
        Set(value As Integer)
            _EEN_CCTLE = value
        End Set
    End Property
    ''' <summary>
    ''' An Integer, while EEC_ACONSTRE is a String. The two can hold different values for the same
    ''' record.
    ''' </summary>
    Public Property EEN_ACONST As Integer
        Get
            ' Returns the Integer constant, 0 on a new record, while EEC_ACONSTRE returns "" at
            ' the same point.
            Return _EEN_ACONST
        End Get
        Set(value As Integer)
            ' Writes only the Integer. EEC_ACONSTRE and EEC_AConstplus keep their text.
            _EEN_ACONST = value
        End Set
    End Property
    ''' <summary>
    ''' A Double that reads 0 until assigned.
    ''' </summary>
    Public Property EEN_VRE As Double
        Get
            ' Returns the Double exactly as stored. ToString uses the current culture, so 0.5 may
            ' print as "0,5" on a machine whose decimal separator is a comma.
            Return _EEN_VRE
        End Get
        Set(value As Double)
            ' Accepts any Double, including NaN and infinities, without a check.
            _EEN_VRE = value
        End Set
    End Property
    Public Property EEN_VLE As Double
        Get
            Return _EEN_VLE
        End Get
        Set(value As Double)
            _EEN_VLE = value
        End Set
    End Property
    Public Property EEN_HRE As Double
        Get
            Return _EEN_HRE
        End Get
        Set(value As Double)
            _EEN_HRE = value
        End Set
    End Property
    Public Property EEN_HLE As Double
        Get
            Return _EEN_HLE
        End Get
        Set(value As Double)
            _EEN_HLE = value
        End Set
    End Property
    ''' <summary>
    ''' A Double that reads 0 until assigned, so 0 is ambiguous here too.
    ''' </summary>
    Public Property EEN_AXILENGTHRE As Double
        Get
            ' Returns a copy of the Double. Code that treats 0 as "not measured" will also treat
            ' an explicitly stored 0 that way.
            Return _EEN_AXILENGTHRE
        End Get
        Set(value As Double)
            _EEN_AXILENGTHRE = value
        End Set
    End Property
    Public Property EEN_AXILENGTHLE As Double
        Get
            Return _EEN_AXILENGTHLE
        End Get
        Set(value As Double)
            _EEN_AXILENGTHLE = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the PCIOLP text for the first side, "" on a new record.
    ''' </summary>
    Public Property EEC_PCIOLPRE As String
        Get
            Return _EEC_PCIOLPRE
        End Get
        Set(value As String)
            _EEC_PCIOLPRE = value
        End Set
    End Property
    Public Property EEC_PCIOLPLE As String
        Get
            Return _EEC_PCIOLPLE
        End Get
        Set(value As String)
            _EEC_PCIOLPLE = value
        End Set
    End Property
    Public Property EEC_ACIOLPRE As String
        Get
            Return _EEC_ACIOLPRE
        End Get
        Set(value As String)
            _EEC_ACIOLPRE = value
        End Set
    End Property
    Public Property EEC_ACIOLPLE As String
        Get
            Return _EEC_ACIOLPLE
        End Get
        Set(value As String)
            _EEC_ACIOLPLE = value
        End Set
    End Property
    ''' <summary>
    ''' A String, stored apart from the Integer EEN_ACONST.
    ''' </summary>
    Public Property EEC_ACONSTRE As String
        Get
            ' Returns "" on a new record. The Integer EEN_ACONST reads 0 at the same point.
            Return _EEC_ACONSTRE
        End Get
        Set(value As String)
            _EEC_ACONSTRE = value
        End Set
    End Property
    ''' <summary>
    ''' A Double that reads 0 until assigned.
    ''' </summary>
    Public Property EEN_IOLPOWER As Double
        Get
            ' Returns a Double, 0 until set, even though it sits among string properties.
            Return _EEN_IOLPOWER
        End Get
        Set(value As Double)
            ' Stores the value as given. Rounding for display, such as to two decimals, is left to
            ' the reader.
            _EEN_IOLPOWER = value
        End Set
    End Property
    ''' <summary>
    ''' An Integer separate from the EEC_colourvisionR string.
    ''' </summary>
    Public Property EEN_COLORVISIONRE As Integer
        Get
            ' Returns the Integer, 0 until set. A string written to EEC_colourvisionR does not
            ' appear here.
            Return _EEN_COLORVISIONRE
        End Get
        Set(value As Integer)
            _EEN_COLORVISIONRE = value
        End Set
    End Property
    Public Property EEN_COLORVISIONLE As Integer
        Get
            Return _EEN_COLORVISIONLE
        End Get
        Set(value As Integer)
            _EEN_COLORVISIONLE = value
        End Set
    End Property
    ''' <summary>
    ''' First of the four Wetret strings, each read and written on its own.
    ''' </summary>
    Public Property EEC_DIALWetretODV As String
        Get
            Return _EEC_DIALWetretODV
        End Get
        Set(value As String)
            _EEC_DIALWetretODV = value
        End Set
    End Property
    Public Property EEC_DIALWetretODH As String
        Get
            Return _EEC_DIALWetretODH
        End Get
        Set(value As String)
            _EEC_DIALWetretODH = value
        End Set
    End Property
    Public Property EEC_DIALWetretOSV As String
        Get
            Return _EEC_DIALWetretOSV
        End Get
        Set(value As String)
            _EEC_DIALWetretOSV = value
        End Set
    End Property
    Public Property EEC_DIALWetretOSH As String
        Get
            Return _EEC_DIALWetretOSH
        End Get
        Set(value As String)
            _EEC_DIALWetretOSH = value
        End Set
    End Property
    ''' <summary>
    ''' First of the Subj strings. Its sel partner EEC_DIALSubjODSel is written separately.
    ''' </summary>
    Public Property EEC_DIALSubjODSPH As String
        Get
            Return _EEC_DIALSubjODSPH
        End Get
        Set(value As String)
            _EEC_DIALSubjODSPH = value
        End Set
    End Property
    Public Property EEC_DIALSubjOSSPH As String
        Get
            Return _EEC_DIALSubjOSSPH
        End Get
        Set(value As String)
            _EEC_DIALSubjOSSPH = value
        End Set
    End Property
    Public Property EEC_DIALSubjODCYL As String
        Get
            Return _EEC_DIALSubjODCYL
        End Get
        Set(value As String)
            _EEC_DIALSubjODCYL = value
        End Set
    End Property
    Public Property EEC_DIALSubjOSCYL As String
        Get
            Return _EEC_DIALSubjOSCYL
        End Get
        Set(value As String)
            _EEC_DIALSubjOSCYL = value
        End Set
    End Property
    Public Property EEC_DIALSubjODAxis As String
        Get
            Return _EEC_DIALSubjODAxis
        End Get
        Set(value As String)
            _EEC_DIALSubjODAxis = value
        End Set
    End Property
    Public Property EEC_DIALSubjOSAxis As String
        Get
            Return _EEC_DIALSubjOSAxis
        End Get
        Set(value As String)
            _EEC_DIALSubjOSAxis = value
        End Set
    End Property
    Public Property EEC_DIALSubjADDOD As String
        Get
            Return _EEC_DIALSubjADDOD
        End Get
        Set(value As String)
            _EEC_DIALSubjADDOD = value
        End Set
    End Property
    Public Property EEC_DIALSubjADDOS As String
        Get
            Return _EEC_DIALSubjADDOS
        End Get
        Set(value As String)
            _EEC_DIALSubjADDOS = value
        End Set
    End Property
    Public Property EEC_DIALPMTODSPH As String
        Get
            Return _EEC_DIALPMTODSPH
        End Get
        Set(value As String)
            _EEC_DIALPMTODSPH = value
        End Set
    End Property
    Public Property EEC_DIALPMTOSSPH As String
        Get
            Return _EEC_DIALPMTOSSPH
        End Get
        Set(value As String)
            _EEC_DIALPMTOSSPH = value
        End Set
    End Property
    Public Property EEC_DIALPMTODCYL As String
        Get
            Return _EEC_DIALPMTODCYL
        End Get
        Set(value As String)
            _EEC_DIALPMTODCYL = value
        End Set
    End Property
    Public Property EEC_DIALPMTOSCYL As String
        Get
            Return _EEC_DIALPMTOSCYL
        End Get
        Set(value As String)
            _EEC_DIALPMTOSCYL = value
        End Set
    End Property
    Public Property EEC_DIALPMTODAxis As String
        Get
            Return _EEC_DIALPMTODAxis
        End Get
        Set(value As String)
            _EEC_DIALPMTODAxis = value
        End Set
    End Property
    Public Property EEC_DIALPMTOSAxis As String
        Get
            Return _EEC_DIALPMTOSAxis
        End Get
        Set(value As String)
            _EEC_DIALPMTOSAxis = value
        End Set
    End Property
    Public Property EEC_DIALPMTADDOD As String
        Get
            Return _EEC_DIALPMTADDOD
        End Get
        Set(value As String)
            _EEC_DIALPMTADDOD = value
        End Set
    End Property
    Public Property EEC_DIALPMTADDOS As String
        Get
            Return _EEC_DIALPMTADDOS
        End Get
        Set(value As String)
            _EEC_DIALPMTADDOS = value
        End Set
    End Property
    Public Property EEC_DIALACCODSPH As String
        Get
            Return _EEC_DIALACCODSPH
        End Get
        Set(value As String)
            _EEC_DIALACCODSPH = value
        End Set
    End Property
    Public Property EEC_DIALACCOSSPH As String
        Get
            Return _EEC_DIALACCOSSPH
        End Get
        Set(value As String)
            _EEC_DIALACCOSSPH = value
        End Set
    End Property
    Public Property EEC_DIALACCODCYL As String
        Get
            Return _EEC_DIALACCODCYL
        End Get
        Set(value As String)
            _EEC_DIALACCODCYL = value
        End Set
    End Property
    Public Property EEC_DIALACCOSCYL As String
        Get
            Return _EEC_DIALACCOSCYL
        End Get
        Set(value As String)
            _EEC_DIALACCOSCYL = value
        End Set
    End Property
    Public Property EEC_DIALACCODAxis As String
        Get
            Return _EEC_DIALACCODAxis
        End Get
        Set(value As String)
            _EEC_DIALACCODAxis = value
        End Set
    End Property
    Public Property EEC_DIALACCOSAxis As String
        Get
            Return _EEC_DIALACCOSAxis
        End Get
        Set(value As String)
            _EEC_DIALACCOSAxis = value
        End Set
    End Property
    Public Property EEC_DIALACCADDOD As String
        Get
            Return _EEC_DIALACCADDOD
        End Get
        Set(value As String)
            _EEC_DIALACCADDOD = value
        End Set
    End Property
    Public Property EEC_DIALACCADDOS As String
        Get
            Return _EEC_DIALACCADDOS
        End Get
        Set(value As String)
            _EEC_DIALACCADDOS = value
        End Set
    End Property
    ''' <summary>
    ''' A ...Sel property is stored apart from the value it sits beside. Setting one does not clear
    ''' or change the other.
    ''' </summary>
    Public Property EEC_DIALSubjODSel As String
        Get
            ' Returns the selection text. It may be filled while the matching value properties are
            ' still "", or the other way round.
            Return _EEC_DIALSubjODSel
        End Get
        Set(value As String)
            ' Stores the selection text without looking at the value it sits beside.
            _EEC_DIALSubjODSel = value
        End Set
    End Property
    Public Property EEC_DIALSubjOSsel As String
        Get
            Return _EEC_DIALSubjOSsel
        End Get
        Set(value As String)
            _EEC_DIALSubjOSsel = value
        End Set
    End Property
    Public Property EEC_DIALSubjADDODSel As String
        Get
            Return _EEC_DIALSubjADDODSel
        End Get
        Set(value As String)
            _EEC_DIALSubjADDODSel = value
        End Set
    End Property
    Public Property EEC_DIALSubjADDOSSel As String
        Get
            Return _EEC_DIALSubjADDOSSel
        End Get
        Set(value As String)
            _EEC_DIALSubjADDOSSel = value
        End Set
    End Property
    Public Property EEC_DIALPMTODsel As String
        Get
            Return _EEC_DIALPMTODsel
        End Get
        Set(value As String)
            _EEC_DIALPMTODsel = value
        End Set
    End Property
    Public Property EEC_DIALPMTOSsel As String
        Get
            Return _EEC_DIALPMTOSsel
        End Get
        Set(value As String)
            _EEC_DIALPMTOSsel = value
        End Set
    End Property
    Public Property EEC_DIALPMTADDODsel As String
        Get
            Return _EEC_DIALPMTADDODsel
        End Get
        Set(value As String)
            _EEC_DIALPMTADDODsel = value
        End Set
    End Property
    Public Property EEC_DIALPMTADDOSsel As String
        Get
            Return _EEC_DIALPMTADDOSsel
        End Get
        Set(value As String)
            _EEC_DIALPMTADDOSsel = value
        End Set
    End Property
    Public Property EEC_DIALACCODsel As String
        Get
            Return _EEC_DIALACCODsel
        End Get
        Set(value As String)
            _EEC_DIALACCODsel = value
        End Set
    End Property
    Public Property EEC_DIALACCOSsel As String
        Get
            Return _EEC_DIALACCOSsel
        End Get
        Set(value As String)
            _EEC_DIALACCOSsel = value
        End Set
    End Property
    Public Property EEC_DIALACCADDODsel As String
        Get
            Return _EEC_DIALACCADDODsel
        End Get
        Set(value As String)
            _EEC_DIALACCADDODsel = value
        End Set
    End Property
    Public Property EEC_DIALACCADDOSsel As String
        Get
            Return _EEC_DIALACCADDOSsel
        End Get
        Set(value As String)
            _EEC_DIALACCADDOSsel = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the DIALOD DV text. The NV and sel strings for the same side are independent of it.
    ''' </summary>
    Public Property EEC_DIALODDV As String
        Get
            Return _EEC_DIALODDV
        End Get
        Set(value As String)
            _EEC_DIALODDV = value
        End Set
    End Property
    Public Property EEC_DIALODNV As String
        Get
            Return _EEC_DIALODNV
        End Get
        Set(value As String)
            _EEC_DIALODNV = value
        End Set
    End Property
    Public Property EEC_DIALODsel As String
        Get
            Return _EEC_DIALODsel
        End Get
        Set(value As String)
            _EEC_DIALODsel = value
        End Set
    End Property
    Public Property EEC_DIALOSDV As String
        Get
            Return _EEC_DIALOSDV
        End Get
        Set(value As String)
            _EEC_DIALOSDV = value
        End Set
    End Property
    Public Property EEC_DIALOSNV As String
        Get
            Return _EEC_DIALOSNV
        End Get
        Set(value As String)
            _EEC_DIALOSNV = value
        End Set
    End Property
    Public Property EEC_DIALOSsel As String
        Get
            Return _EEC_DIALOSsel
        End Get
        Set(value As String)
            _EEC_DIALOSsel = value
        End Set
    End Property
    Public Property EEC_DIALService As String
        Get
            Return _EEC_DIALService
        End Get
        Set(value As String)
            _EEC_DIALService = value
        End Set
    End Property
    Public Property EEC_DIALcomment As String
        Get
            Return _EEC_DIALcomment
        End Get
        Set(value As String)
            _EEC_DIALcomment = value
        End Set
    End Property
    Public Property EEC_DialArmSphOD As String
        Get
            Return _EEC_DialArmSphOD
        End Get
        Set(value As String)
            _EEC_DialArmSphOD = value
        End Set
    End Property
    Public Property EEC_DialArmCylOD As String
        Get
            Return _EEC_DialArmCylOD
        End Get
        Set(value As String)
            _EEC_DialArmCylOD = value
        End Set
    End Property
    Public Property EEC_DialArmSphOS As String
        Get
            Return _EEC_DialArmSphOS
        End Get
        Set(value As String)
            _EEC_DialArmSphOS = value
        End Set
    End Property
    Public Property EEC_DialArmCylOS As String
        Get
            Return _EEC_DialArmCylOS
        End Get
        Set(value As String)
            _EEC_DialArmCylOS = value
        End Set
    End Property
    Public Property EEC_DialArmAxisOD As String
        Get
            Return _EEC_DialArmAxisOD
        End Get
        Set(value As String)
            _EEC_DialArmAxisOD = value
        End Set
    End Property
    Public Property EEC_DialArmAxisOS As String
        Get
            Return _EEC_DialArmAxisOS
        End Get
        Set(value As String)
            _EEC_DialArmAxisOS = value
        End Set
    End Property
    ''' <summary>
    ''' A String independent of EEN_ACONST and EEC_ACONSTRE.
    ''' </summary>
    Public Property EEC_AConstplus As String
        Get
            ' Returns "" on a new record, unlike EEN_ACONST, which reads 0.
            Return _EEC_AConstplus
        End Get
        Set(value As String)
            _EEC_AConstplus = value
        End Set
    End Property
    ''' <summary>
    ''' An Integer separate from the EEC_schirmerR string.
    ''' </summary>
    Public Property EEN_SchimerTestOD As Integer
        Get
            ' Returns the Integer, 0 until set. EEC_schirmerR is a separate String.
            Return _EEN_SchimerTestOD
        End Get
        Set(value As Integer)
            _EEN_SchimerTestOD = value
        End Set
    End Property
    Public Property EEN_SchimerTestOS As Integer
        Get
            Return _EEN_SchimerTestOS
        End Get
        Set(value As Integer)
            _EEN_SchimerTestOS = value
        End Set
    End Property
    Public Property EEC_ConealSensOD As String
        Get
            Return _EEC_ConealSensOD
        End Get
        Set(value As String)
            _EEC_ConealSensOD = value
        End Set
    End Property
    Public Property EEC_ConealSensOS As String
        Get
            Return _EEC_ConealSensOS
        End Get
        Set(value As String)
            _EEC_ConealSensOS = value
        End Set
    End Property
    Public Property EEC_TonoOM As String
        Get
            Return _EEC_TonoOM
        End Get
        Set(value As String)
            _EEC_TonoOM = value
        End Set
    End Property
    Public Property EEC_TonoCT As String
        Get
            Return _EEC_TonoCT
        End Get
        Set(value As String)
            _EEC_TonoCT = value
        End Set
    End Property
    ''' <summary>
    ''' A Double that reads 0 until assigned.
    ''' </summary>
    Public Property EEN_TonoNPC As Double
        Get
            ' Returns a copy of the Double, 0 until set.
            Return _EEN_TonoNPC
        End Get
        Set(value As Double)
            ' Stores any Double, NaN included. The Tono string fields are not updated.
            _EEN_TonoNPC = value
        End Set
    End Property
    Public Property EEN_TonoNPL As Double
        Get
            Return _EEN_TonoNPL
        End Get
        Set(value As Double)
            _EEN_TonoNPL = value
        End Set
    End Property
    Public Property EEC_TonoComments As String
        Get
            Return _EEC_TonoComments
        End Get
        Set(value As String)
            _EEC_TonoComments = value
        End Set
    End Property
    Public Property EEC_ContraSensOD As String
        Get
            Return _EEC_ContraSensOD
        End Get
        Set(value As String)
            _EEC_ContraSensOD = value
        End Set
    End Property
    Public Property EEC_ContraSensOS As String
        Get
            Return _EEC_ContraSensOS
        End Get
        Set(value As String)
            _EEC_ContraSensOS = value
        End Set
    End Property
    Public Property EEC_ConfrontOD As String
        Get
            Return _EEC_ConfrontOD
        End Get
        Set(value As String)
            _EEC_ConfrontOD = value
        End Set
    End Property
    Public Property EEC_ConfrontOS As String
        Get
            Return _EEC_ConfrontOS
        End Get
        Set(value As String)
            _EEC_ConfrontOS = value
        End Set
    End Property
    ''' <summary>
    ''' The side letter here is a prefix. EEC_RANTESEGMENT is the partner, two properties down.
    ''' </summary>
    Public Property EEC_LANTESEGMENT As String
        Get
            Return _EEC_LANTESEGMENT
        End Get
        Set(value As String)
            _EEC_LANTESEGMENT = value
        End Set
    End Property
    Public Property EEC_RANTESEGMENT As String
        Get
            Return _EEC_RANTESEGMENT
        End Get
        Set(value As String)
            _EEC_RANTESEGMENT = value
        End Set
    End Property
    Public Property EEC_LEFTLENS As String
        Get
            Return _EEC_LEFTLENS
        End Get
        Set(value As String)
            _EEC_LEFTLENS = value
        End Set
    End Property
    Public Property EEC_RIGHTLENS As String
        Get
            Return _EEC_RIGHTLENS
        End Get
        Set(value As String)
            _EEC_RIGHTLENS = value
        End Set
    End Property
    Public Property EEC_LEXTRAOCMOVEMENT As String
        Get
            Return _EEC_LEXTRAOCMOVEMENT
        End Get
        Set(value As String)
            _EEC_LEXTRAOCMOVEMENT = value
        End Set
    End Property
    Public Property EEC_REXTRAOCMOVEMENT As String
        Get
            Return _EEC_REXTRAOCMOVEMENT
        End Get
        Set(value As String)
            _EEC_REXTRAOCMOVEMENT = value
        End Set
    End Property
    Public Property EEC_LFUNEXAMDILATED As String
        Get
            Return _EEC_LFUNEXAMDILATED
        End Get
        Set(value As String)
            _EEC_LFUNEXAMDILATED = value
        End Set
    End Property
    Public Property EEC_RFUNEXAMDILATED As String
        Get
            Return _EEC_RFUNEXAMDILATED
        End Get
        Set(value As String)
            _EEC_RFUNEXAMDILATED = value
        End Set
    End Property
    Public Property EEC_LFUNEXAMUNDILATED As String
        Get
            Return _EEC_LFUNEXAMUNDILATED
        End Get
        Set(value As String)
            _EEC_LFUNEXAMUNDILATED = value
        End Set
    End Property
    Public Property EEC_RFUNEXAMUNDILATED As String
        Get
            Return _EEC_RFUNEXAMUNDILATED
        End Get
        Set(value As String)
            _EEC_RFUNEXAMUNDILATED = value
        End Set
    End Property
    Public Property EEC_LINDIRCTOPH As String
        Get
            Return _EEC_LINDIRCTOPH
        End Get
        Set(value As String)
            _EEC_LINDIRCTOPH = value
        End Set
    End Property
    Public Property EEC_RINDIRCTOPH As String
        Get
            Return _EEC_RINDIRCTOPH
        End Get
        Set(value As String)
            _EEC_RINDIRCTOPH = value
        End Set
    End Property
    Public Property EEC_LGONIOSCOPY As String
        Get
            Return _EEC_LGONIOSCOPY
        End Get
        Set(value As String)
            _EEC_LGONIOSCOPY = value
        End Set
    End Property
    Public Property EEC_RGONIOSCOPY As String
        Get
            Return _EEC_RGONIOSCOPY
        End Get
        Set(value As String)
            _EEC_RGONIOSCOPY = value
        End Set
    End Property
    Public Property EEC_AnteriorChambR As String
        Get
            Return _EEC_AnteriorChambR
        End Get
        Set(value As String)
            _EEC_AnteriorChambR = value
        End Set
    End Property
    Public Property EEC_AnteriorChambL As String
        Get
            Return _EEC_AnteriorChambL
        End Get
        Set(value As String)
            _EEC_AnteriorChambL = value
        End Set
    End Property
    Public Property EEC_CorneaR As String
        Get
            Return _EEC_CorneaR
        End Get
        Set(value As String)
            _EEC_CorneaR = value
        End Set
    End Property
    Public Property EEC_CorneaL As String
        Get
            Return _EEC_CorneaL
        End Get
        Set(value As String)
            _EEC_CorneaL = value
        End Set
    End Property
    Public Property EEC_pgtype As String
        Get
            Return _EEC_pgtype
        End Get
        Set(value As String)
            _EEC_pgtype = value
        End Set
    End Property
    Public Property EEC_dry As String
        Get
            Return _EEC_dry
        End Get
        Set(value As String)
            _EEC_dry = value
        End Set
    End Property
    ''' <summary>
    ''' Not the same field as EEC_dialated. Callers must use the exact name that the other side of
    ''' the mapping expects.
    ''' </summary>
    Public Property EEC_dialted As String
        Get
            ' Returns the _EEC_dialted text, "" on a new record.
            Return _EEC_dialted
        End Get
        Set(value As String)
            ' Writes only _EEC_dialted. EEC_dialated keeps its own value.
            _EEC_dialted = value
        End Set
    End Property
    Public Property EEC_ATTR As String
        Get
            Return _EEC_ATTR
        End Get
        Set(value As String)
            _EEC_ATTR = value
        End Set
    End Property
    Public Property EEC_ATTL As String
        Get
            Return _EEC_ATTL
        End Get
        Set(value As String)
            _EEC_ATTL = value
        End Set
    End Property
    ''' <summary>
    ''' Named armSphR11, while the L partner is EEC_spharmL11. Code pairing sides by name has to
    ''' list both names explicitly.
    ''' </summary>
    Public Property EEC_armSphR11 As String
        Get
            Return _EEC_armSphR11
        End Get
        Set(value As String)
            _EEC_armSphR11 = value
        End Set
    End Property
    Public Property EEC_spharmL11 As String
        Get
            Return _EEC_spharmL11
        End Get
        Set(value As String)
            _EEC_spharmL11 = value
        End Set
    End Property
    Public Property EEC_cylarmR11 As String
        Get
            Return _EEC_cylarmR11
        End Get
        Set(value As String)
            _EEC_cylarmR11 = value
        End Set
    End Property
    Public Property EEC_cylarmL11 As String
        Get
            Return _EEC_cylarmL11
        End Get
        Set(value As String)
            _EEC_cylarmL11 = value
        End Set
    End Property
    Public Property EEC_axisarmR11 As String
        Get
            Return _EEC_axisarmR11
        End Get
        Set(value As String)
            _EEC_axisarmR11 = value
        End Set
    End Property
    Public Property EEC_axisarmL11 As String
        Get
            Return _EEC_axisarmL11
        End Get
        Set(value As String)
            _EEC_axisarmL11 = value
        End Set
    End Property
    ''' <summary>
    ''' The R sph value in the DA group is spelled spDA, while the L value is sphDAL.
    ''' </summary>
    Public Property EEC_spDA As String
        Get
            Return _EEC_spDA
        End Get
        Set(value As String)
            _EEC_spDA = value
        End Set
    End Property
    Public Property EEC_cylDA As String
        Get
            Return _EEC_cylDA
        End Get
        Set(value As String)
            _EEC_cylDA = value
        End Set
    End Property
    Public Property EEC_pwrDA As String
        Get
            Return _EEC_pwrDA
        End Get
        Set(value As String)
            _EEC_pwrDA = value
        End Set
    End Property
    Public Property EEC_dialaccR As String
        Get
            Return _EEC_dialaccR
        End Get
        Set(value As String)
            _EEC_dialaccR = value
        End Set
    End Property
    Public Property EEC_addDA As String
        Get
            Return _EEC_addDA
        End Get
        Set(value As String)
            _EEC_addDA = value
        End Set
    End Property
    Public Property EEC_dialacctR As String
        Get
            Return _EEC_dialacctR
        End Get
        Set(value As String)
            _EEC_dialacctR = value
        End Set
    End Property
    Public Property EEC_sphDAL As String
        Get
            Return _EEC_sphDAL
        End Get
        Set(value As String)
            _EEC_sphDAL = value
        End Set
    End Property
    Public Property EEC_cylDAL As String
        Get
            Return _EEC_cylDAL
        End Get
        Set(value As String)
            _EEC_cylDAL = value
        End Set
    End Property
    Public Property EEC_pwrDAL As String
        Get
            Return _EEC_pwrDAL
        End Get
        Set(value As String)
            _EEC_pwrDAL = value
        End Set
    End Property
    Public Property EEC_dialaccL As String
        Get
            Return _EEC_dialaccL
        End Get
        Set(value As String)
            _EEC_dialaccL = value
        End Set
    End Property
    Public Property EEC_addDAL As String
        Get
            Return _EEC_addDAL
        End Get
        Set(value As String)
            _EEC_addDAL = value
        End Set
    End Property
    Public Property EEC_dialacctL As String
        Get
            Return _EEC_dialacctL
        End Get
        Set(value As String)
            _EEC_dialacctL = value
        End Set
    End Property
    ''' <summary>
    ''' One of eight separate R slots. No index-based access exists, so loops over the slots have to
    ''' name each property.
    ''' </summary>
    Public Property EEC_RetinoR1 As String
        Get
            ' Returns one Retino slot. Without index-based access, code that fills the slots one
            ' by one cannot go past the eight per side declared here.
            Return _EEC_RetinoR1
        End Get
        Set(value As String)
            ' Writes a single slot. The other fifteen Retino slots are unchanged.
            _EEC_RetinoR1 = value
        End Set
    End Property
    Public Property EEC_RetinoR2 As String
        Get
            Return _EEC_RetinoR2
        End Get
        Set(value As String)
            _EEC_RetinoR2 = value
        End Set
    End Property
    Public Property EEC_RetinoR3 As String
        Get
            Return _EEC_RetinoR3
        End Get
        Set(value As String)
            _EEC_RetinoR3 = value
        End Set
    End Property
    Public Property EEC_RetinoR4 As String
        Get
            Return _EEC_RetinoR4
        End Get
        Set(value As String)
            _EEC_RetinoR4 = value
        End Set
    End Property
    Public Property EEC_RetinoR5 As String
        Get
            Return _EEC_RetinoR5
        End Get
        Set(value As String)
            _EEC_RetinoR5 = value
        End Set
    End Property
    Public Property EEC_RetinoR6 As String
        Get
            Return _EEC_RetinoR6
        End Get
        Set(value As String)
            _EEC_RetinoR6 = value
        End Set
    End Property
    Public Property EEC_RetinoR7 As String
        Get
            Return _EEC_RetinoR7
        End Get
        Set(value As String)
            _EEC_RetinoR7 = value
        End Set
    End Property
    Public Property EEC_RetinoR8 As String
        Get
            Return _EEC_RetinoR8
        End Get
        Set(value As String)
            _EEC_RetinoR8 = value
        End Set
    End Property
    Public Property EEC_RetinoL1 As String
        Get
            Return _EEC_RetinoL1
        End Get
        Set(value As String)
            _EEC_RetinoL1 = value
        End Set
    End Property
    Public Property EEC_RetinoL2 As String
        Get
            Return _EEC_RetinoL2
        End Get
        Set(value As String)
            _EEC_RetinoL2 = value
        End Set
    End Property
    Public Property EEC_RetinoL3 As String
        Get
            Return _EEC_RetinoL3
        End Get
        Set(value As String)
            _EEC_RetinoL3 = value
        End Set
    End Property
    Public Property EEC_RetinoL4 As String
        Get
            Return _EEC_RetinoL4
        End Get
        Set(value As String)
            _EEC_RetinoL4 = value
        End Set
    End Property
    Public Property EEC_RetinoL5 As String
        Get
            Return _EEC_RetinoL5
        End Get
        Set(value As String)
            _EEC_RetinoL5 = value
        End Set
    End Property
    Public Property EEC_RetinoL6 As String
        Get
            Return _EEC_RetinoL6
        End Get
        Set(value As String)
            _EEC_RetinoL6 = value
        End Set
    End Property
    Public Property EEC_RetinoL7 As String
        Get
            Return _EEC_RetinoL7
        End Get
        Set(value As String)
            _EEC_RetinoL7 = value
        End Set
    End Property
    Public Property EEC_RetinoL8 As String
        Get
            Return _EEC_RetinoL8
        End Get
        Set(value As String)
            _EEC_RetinoL8 = value
        End Set
    End Property
    ''' <summary>
    ''' Returns "" on a new record. The ADD strings for each side are separate properties.
    ''' </summary>
    Public Property EEC_DRYACCEPTANCEOD As String
        Get
            Return _EEC_DRYACCEPTANCEOD
        End Get
        Set(value As String)
            _EEC_DRYACCEPTANCEOD = value
        End Set
    End Property
    Public Property EEC_DRYACCEPTANCEOS As String
        Get
            Return _EEC_DRYACCEPTANCEOS
        End Get
        Set(value As String)
            _EEC_DRYACCEPTANCEOS = value
        End Set
    End Property
    Public Property EEC_DRYACCEPTANCEADDOD As String
        Get
            Return _EEC_DRYACCEPTANCEADDOD
        End Get
        Set(value As String)
            _EEC_DRYACCEPTANCEADDOD = value
        End Set
    End Property
    Public Property EEC_DRYACCEPTANCEADDOS As String
        Get
            Return _EEC_DRYACCEPTANCEADDOS
        End Get
        Set(value As String)
            _EEC_DRYACCEPTANCEADDOS = value
        End Set
    End Property
    ''' <summary>
    ''' The k1 m value for the unsuffixed side. Its L partner is EEC_k1mL.
    ''' </summary>
    Public Property EEC_k1m As String
        Get
            Return _EEC_k1m
        End Get
        Set(value As String)
            _EEC_k1m = value
        End Set
    End Property
    Public Property EEC_k1dio As String
        Get
            Return _EEC_k1dio
        End Get
        Set(value As String)
            _EEC_k1dio = value
        End Set
    End Property
    Public Property EEC_k1axis As String
        Get
            Return _EEC_k1axis
        End Get
        Set(value As String)
            _EEC_k1axis = value
        End Set
    End Property
    Public Property EEC_k1mL As String
        Get
            Return _EEC_k1mL
        End Get
        Set(value As String)
            _EEC_k1mL = value
        End Set
    End Property
    Public Property EEC_k1dioL As String
        Get
            Return _EEC_k1dioL
        End Get
        Set(value As String)
            _EEC_k1dioL = value
        End Set
    End Property
    Public Property EEC_k1axisL As String
        Get
            Return _EEC_k1axisL
        End Get
        Set(value As String)
            _EEC_k1axisL = value
        End Set
    End Property
    Public Property EEC_k2m As String
        Get
            Return _EEC_k2m
        End Get
        Set(value As String)
            _EEC_k2m = value
        End Set
    End Property
    Public Property EEC_k2dio As String
        Get
            Return _EEC_k2dio
        End Get
        Set(value As String)
            _EEC_k2dio = value
        End Set
    End Property
    Public Property EEC_k2axis As String
        Get
            Return _EEC_k2axis
        End Get
        Set(value As String)
            _EEC_k2axis = value
        End Set
    End Property
    Public Property EEC_k2mL As String
        Get
            Return _EEC_k2mL
        End Get
        Set(value As String)
            _EEC_k2mL = value
        End Set
    End Property
    Public Property EEC_k2dioL As String
        Get
            Return _EEC_k2dioL
        End Get
        Set(value As String)
            _EEC_k2dioL = value
        End Set
    End Property
    Public Property EEC_k2axisL As String
        Get
            Return _EEC_k2axisL
        End Get
        Set(value As String)
            _EEC_k2axisL = value
        End Set
    End Property
    ''' <summary>
    ''' The cyl power for the unsuffixed side. The L form is EEC_cylpwrL.
    ''' </summary>
    Public Property EEC_cylpwr As String
        Get
            Return _EEC_cylpwr
        End Get
        Set(value As String)
            _EEC_cylpwr = value
        End Set
    End Property
    Public Property EEC_cylaxis As String
        Get
            Return _EEC_cylaxis
        End Get
        Set(value As String)
            _EEC_cylaxis = value
        End Set
    End Property
    Public Property EEC_cylpwrL As String
        Get
            Return _EEC_cylpwrL
        End Get
        Set(value As String)
            _EEC_cylpwrL = value
        End Set
    End Property
    Public Property EEC_cylaxisL As String
        Get
            Return _EEC_cylaxisL
        End Get
        Set(value As String)
            _EEC_cylaxisL = value
        End Set
    End Property
    Public Property EEC_RAMOD As String
        Get
            Return _EEC_RAMOD
        End Get
        Set(value As String)
            _EEC_RAMOD = value
        End Set
    End Property
    Public Property EEC_RAMOS As String
        Get
            Return _EEC_RAMOS
        End Get
        Set(value As String)
            _EEC_RAMOS = value
        End Set
    End Property
    Public Property EEC_POTOD As String
        Get
            Return _EEC_POTOD
        End Get
        Set(value As String)
            _EEC_POTOD = value
        End Set
    End Property
    Public Property EEC_POTOS As String
        Get
            Return _EEC_POTOS
        End Get
        Set(value As String)
            _EEC_POTOS = value
        End Set
    End Property
    Public Property EEC_POPUDiameterOD As String
        Get
            Return _EEC_POPUDiameterOD
        End Get
        Set(value As String)
            _EEC_POPUDiameterOD = value
        End Set
    End Property
    Public Property EEC_POPUDiameterOS As String
        Get
            Return _EEC_POPUDiameterOS
        End Get
        Set(value As String)
            _EEC_POPUDiameterOS = value
        End Set
    End Property
    ''' <summary>
    ''' The plain pachymetry value for OD. EEC_pachymetryCOD is a separate field.
    ''' </summary>
    Public Property EEC_pachymetryOD As String
        Get
            Return _EEC_pachymetryOD
        End Get
        Set(value As String)
            _EEC_pachymetryOD = value
        End Set
    End Property
    Public Property EEC_pachymetryOS As String
        Get
            Return _EEC_pachymetryOS
        End Get
        Set(value As String)
            _EEC_pachymetryOS = value
        End Set
    End Property
    Public Property EEC_pachymetryCOD As String
        Get
            Return _EEC_pachymetryCOD
        End Get
        Set(value As String)
            _EEC_pachymetryCOD = value
        End Set
    End Property
    Public Property EEC_pachymetryCOS As String
        Get
            Return _EEC_pachymetryCOS
        End Get
        Set(value As String)
            _EEC_pachymetryCOS = value
        End Set
    End Property
    Public Property EEC_syringingOD As String
        Get
            Return _EEC_syringingOD
        End Get
        Set(value As String)
            _EEC_syringingOD = value
        End Set
    End Property
    Public Property EEC_syringingOS As String
        Get
            Return _EEC_syringingOS
        End Get
        Set(value As String)
            _EEC_syringingOS = value
        End Set
    End Property
    Public Property EEC_amslerOD As String
        Get
            Return _EEC_amslerOD
        End Get
        Set(value As String)
            _EEC_amslerOD = value
        End Set
    End Property
    Public Property EEC_amslerOS As String
        Get
            Return _EEC_amslerOS
        End Get
        Set(value As String)
            _EEC_amslerOS = value
        End Set
    End Property
    Public Property EEC_prelcomment As String
        Get
            Return _EEC_prelcomment
        End Get
        Set(value As String)
            _EEC_prelcomment = value
        End Set
    End Property
    Public Property EEC_SlitLampR As String
        Get
            Return _EEC_SlitLampR
        End Get
        Set(value As String)
            _EEC_SlitLampR = value
        End Set
    End Property
    Public Property EEC_SlitLampL As String
        Get
            Return _EEC_SlitLampL
        End Get
        Set(value As String)
            _EEC_SlitLampL = value
        End Set
    End Property
    ''' <summary>
    ''' Not the same field as EEC_dialted. Callers must use the exact name that the other side of
    ''' the mapping expects.
    ''' </summary>
    Public Property EEC_dialated As String
        Get
            ' Returns the _EEC_dialated text, "" on a new record.
            Return _EEC_dialated
        End Get
        Set(value As String)
            ' Writes only _EEC_dialated. EEC_dialted is untouched.
            _EEC_dialated = value
        End Set
    End Property
    Public Property EEC_undialated As String
        Get
            Return _EEC_undialated
        End Get
        Set(value As String)
            _EEC_undialated = value
        End Set
    End Property
    Public Property EEC_OphthalmologyDR As String
        Get
            Return _EEC_OphthalmologyDR
        End Get
        Set(value As String)
            _EEC_OphthalmologyDR = value
        End Set
    End Property
    Public Property EEC_OphthalmologyDL As String
        Get
            Return _EEC_OphthalmologyDL
        End Get
        Set(value As String)
            _EEC_OphthalmologyDL = value
        End Set
    End Property
    Public Property EEC_CornealReflex As String
        Get
            Return _EEC_CornealReflex
        End Get
        Set(value As String)
            _EEC_CornealReflex = value
        End Set
    End Property
    Public Property EEC_covertestdis As String
        Get
            Return _EEC_covertestdis
        End Get
        Set(value As String)
            _EEC_covertestdis = value
        End Set
    End Property
    Public Property EEC_covertestnear As String
        Get
            Return _EEC_covertestnear
        End Get
        Set(value As String)
            _EEC_covertestnear = value
        End Set
    End Property
    ''' <summary>
    ''' A single string not split by side, returned exactly as stored.
    ''' </summary>
    Public Property EEC_npcrcvrypoint As String
        Get
            Return _EEC_npcrcvrypoint
        End Get
        Set(value As String)
            _EEC_npcrcvrypoint = value
        End Set
    End Property
    Public Property EEC_npaR As String
        Get
            Return _EEC_npaR
        End Get
        Set(value As String)
            _EEC_npaR = value
        End Set
    End Property
    Public Property EEC_npaL As String
        Get
            Return _EEC_npaL
        End Get
        Set(value As String)
            _EEC_npaL = value
        End Set
    End Property
    Public Property EEC_blurR As String
        Get
            Return _EEC_blurR
        End Get
        Set(value As String)
            _EEC_blurR = value
        End Set
    End Property
    Public Property EEC_blurL As String
        Get
            Return _EEC_blurL
        End Get
        Set(value As String)
            _EEC_blurL = value
        End Set
    End Property
    Public Property EEC_clrR As String
        Get
            Return _EEC_clrR
        End Get
        Set(value As String)
            _EEC_clrR = value
        End Set
    End Property
    Public Property EEC_clrL As String
        Get
            Return _EEC_clrL
        End Get
        Set(value As String)
            _EEC_clrL = value
        End Set
    End Property
    Public Property EEC_synapFR As String
        Get
            Return _EEC_synapFR
        End Get
        Set(value As String)
            _EEC_synapFR = value
        End Set
    End Property
    Public Property EEC_synapFL As String
        Get
            Return _EEC_synapFL
        End Get
        Set(value As String)
            _EEC_synapFL = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 until assigned.
    ''' </summary>
    Public Property EEN_smp As Integer
        Get
            ' Returns the Integer, 0 until set. The synap strings around it return "" on a new
            ' record.
            Return _EEN_smp
        End Get
        Set(value As Integer)
            _EEN_smp = value
        End Set
    End Property
    Public Property EEC_synapADD As String
        Get
            Return _EEC_synapADD
        End Get
        Set(value As String)
            _EEC_synapADD = value
        End Set
    End Property
    Public Property EEC_synapABD As String
        Get
            Return _EEC_synapABD
        End Get
        Set(value As String)
            _EEC_synapABD = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 until assigned.
    ''' </summary>
    Public Property EEN_fusion As Integer
        Get
            ' Returns the fusion Integer, 0 until set.
            Return _EEN_fusion
        End Get
        Set(value As Integer)
            _EEN_fusion = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 until assigned.
    ''' </summary>
    Public Property EEN_Stereopsis As Integer
        Get
            ' Returns the stereopsis Integer. A value such as 40 is stored with no unit attached.
            Return _EEN_Stereopsis
        End Get
        Set(value As Integer)
            _EEN_Stereopsis = value
        End Set
    End Property
    Public Property EEC_flytestR As String
        Get
            Return _EEC_flytestR
        End Get
        Set(value As String)
            _EEC_flytestR = value
        End Set
    End Property
    Public Property EEC_flytestL As String
        Get
            Return _EEC_flytestL
        End Get
        Set(value As String)
            _EEC_flytestL = value
        End Set
    End Property
    Public Property EEC_randomR As String
        Get
            Return _EEC_randomR
        End Get
        Set(value As String)
            _EEC_randomR = value
        End Set
    End Property
    Public Property EEC_randomL As String
        Get
            Return _EEC_randomL
        End Get
        Set(value As String)
            _EEC_randomL = value
        End Set
    End Property
    Public Property EEC_pbctDis As String
        Get
            Return _EEC_pbctDis
        End Get
        Set(value As String)
            _EEC_pbctDis = value
        End Set
    End Property
    Public Property EEC_pbctNear As String
        Get
            Return _EEC_pbctNear
        End Get
        Set(value As String)
            _EEC_pbctNear = value
        End Set
    End Property
    Public Property EEC_worthdot As String
        Get
            Return _EEC_worthdot
        End Get
        Set(value As String)
            _EEC_worthdot = value
        End Set
    End Property
    ''' <summary>
    ''' One of eight separate R slots, with no index-based access.
    ''' </summary>
    Public Property EEC_extrocR1 As String
        Get
            ' Returns one extroc slot. Like the Retino slots, there are eight per side and no
            ' index-based access.
            Return _EEC_extrocR1
        End Get
        Set(value As String)
            _EEC_extrocR1 = value
        End Set
    End Property
    Public Property EEC_extrocR2 As String
        Get
            Return _EEC_extrocR2
        End Get
        Set(value As String)
            _EEC_extrocR2 = value
        End Set
    End Property
    Public Property EEC_extrocR3 As String
        Get
            Return _EEC_extrocR3
        End Get
        Set(value As String)
            _EEC_extrocR3 = value
        End Set
    End Property
    Public Property EEC_extrocR4 As String
        Get
            Return _EEC_extrocR4
        End Get
        Set(value As String)
            _EEC_extrocR4 = value
        End Set
    End Property
    Public Property EEC_extrocR5 As String
        Get
            Return _EEC_extrocR5
        End Get
        Set(value As String)
            _EEC_extrocR5 = value
        End Set
    End Property
    Public Property EEC_extrocR6 As String
        Get
            Return _EEC_extrocR6
        End Get
        Set(value As String)
            _EEC_extrocR6 = value
        End Set
    End Property
    Public Property EEC_extrocR7 As String
        Get
            Return _EEC_extrocR7
        End Get
        Set(value As String)
            _EEC_extrocR7 = value
        End Set
    End Property
    Public Property EEC_extrocR8 As String
        Get
            Return _EEC_extrocR8
        End Get
        Set(value As String)
            _EEC_extrocR8 = value
        End Set
    End Property
    Public Property EEC_extrocL1 As String
        Get
            Return _EEC_extrocL1
        End Get
        Set(value As String)
            _EEC_extrocL1 = value
        End Set
    End Property
    Public Property EEC_extrocL2 As String
        Get
            Return _EEC_extrocL2
        End Get
        Set(value As String)
            _EEC_extrocL2 = value
        End Set
    End Property
    Public Property EEC_extrocL3 As String
        Get
            Return _EEC_extrocL3
        End Get
        Set(value As String)
            _EEC_extrocL3 = value
        End Set
    End Property
    Public Property EEC_extrocL4 As String
        Get
            Return _EEC_extrocL4
        End Get
        Set(value As String)
            _EEC_extrocL4 = value
        End Set
    End Property
    Public Property EEC_extrocL5 As String
        Get
            Return _EEC_extrocL5
        End Get
        Set(value As String)
            _EEC_extrocL5 = value
        End Set
    End Property
    Public Property EEC_extrocL6 As String
        Get
            Return _EEC_extrocL6
        End Get
        Set(value As String)
            _EEC_extrocL6 = value
        End Set
    End Property
    Public Property EEC_extrocL7 As String
        Get
            Return _EEC_extrocL7
        End Get
        Set(value As String)
            _EEC_extrocL7 = value
        End Set
    End Property
    Public Property EEC_extrocL8 As String
        Get
            Return _EEC_extrocL8
        End Get
        Set(value As String)
            _EEC_extrocL8 = value
        End Set
    End Property
    ''' <summary>
    ''' A single string for the whole record, "" until set.
    ''' </summary>
    Public Property EEC_hesschart As String
        Get
            Return _EEC_hesschart
        End Get
        Set(value As String)
            _EEC_hesschart = value
        End Set
    End Property
    Public Property EEC_orthcmnt As String
        Get
            Return _EEC_orthcmnt
        End Get
        Set(value As String)
            _EEC_orthcmnt = value
        End Set
    End Property
    Public Property EEC_DIPCHART As String
        Get
            Return _EEC_DIPCHART
        End Get
        Set(value As String)
            _EEC_DIPCHART = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the lens-type text. The per-side brand, base, power and diameter fields are not tied
    ''' to it.
    ''' </summary>
    Public Property EEC_LENSTYPE As String
        Get
            Return _EEC_LENSTYPE
        End Get
        Set(value As String)
            _EEC_LENSTYPE = value
        End Set
    End Property
    Public Property EEC_lenscmp As String
        Get
            Return _EEC_lenscmp
        End Get
        Set(value As String)
            _EEC_lenscmp = value
        End Set
    End Property
    Public Property EEC_brndR As String
        Get
            Return _EEC_brndR
        End Get
        Set(value As String)
            _EEC_brndR = value
        End Set
    End Property
    Public Property EEC_baseR As String
        Get
            Return _EEC_baseR
        End Get
        Set(value As String)
            _EEC_baseR = value
        End Set
    End Property
    Public Property EEC_powerR As String
        Get
            Return _EEC_powerR
        End Get
        Set(value As String)
            _EEC_powerR = value
        End Set
    End Property
    Public Property EEC_diamtrR As String
        Get
            Return _EEC_diamtrR
        End Get
        Set(value As String)
            _EEC_diamtrR = value
        End Set
    End Property
    Public Property EEC_brndL As String
        Get
            Return _EEC_brndL
        End Get
        Set(value As String)
            _EEC_brndL = value
        End Set
    End Property
    Public Property EEC_baseL As String
        Get
            Return _EEC_baseL
        End Get
        Set(value As String)
            _EEC_baseL = value
        End Set
    End Property
    Public Property EEC_powerL As String
        Get
            Return _EEC_powerL
        End Get
        Set(value As String)
            _EEC_powerL = value
        End Set
    End Property
    Public Property EEC_diamtrL As String
        Get
            Return _EEC_diamtrL
        End Get
        Set(value As String)
            _EEC_diamtrL = value
        End Set
    End Property
    Public Property EEC_disposibility As String
        Get
            Return _EEC_disposibility
        End Get
        Set(value As String)
            _EEC_disposibility = value
        End Set
    End Property
    Public Property EEC_wearinghr As String
        Get
            Return _EEC_wearinghr
        End Get
        Set(value As String)
            _EEC_wearinghr = value
        End Set
    End Property
    Public Property EEC_typsolution As String
        Get
            Return _EEC_typsolution
        End Get
        Set(value As String)
            _EEC_typsolution = value
        End Set
    End Property
    ''' <summary>
    ''' First SA property for the R side. The L names end in SAL.
    ''' </summary>
    Public Property EEC_sphSAR As String
        Get
            Return _EEC_sphSAR
        End Get
        Set(value As String)
            _EEC_sphSAR = value
        End Set
    End Property
    Public Property EEC_cylSAR As String
        Get
            Return _EEC_cylSAR
        End Get
        Set(value As String)
            _EEC_cylSAR = value
        End Set
    End Property
    Public Property EEC_pwrSAR As String
        Get
            Return _EEC_pwrSAR
        End Get
        Set(value As String)
            _EEC_pwrSAR = value
        End Set
    End Property
    Public Property EEC_vaSAR As String
        Get
            Return _EEC_vaSAR
        End Get
        Set(value As String)
            _EEC_vaSAR = value
        End Set
    End Property
    Public Property EEC_subaccR As String
        Get
            Return _EEC_subaccR
        End Get
        Set(value As String)
            _EEC_subaccR = value
        End Set
    End Property
    Public Property EEC_addpwrSAR As String
        Get
            Return _EEC_addpwrSAR
        End Get
        Set(value As String)
            _EEC_addpwrSAR = value
        End Set
    End Property
    Public Property EEC_addvaSAR As String
        Get
            Return _EEC_addvaSAR
        End Get
        Set(value As String)
            _EEC_addvaSAR = value
        End Set
    End Property
    Public Property EEC_sphSAL As String
        Get
            Return _EEC_sphSAL
        End Get
        Set(value As String)
            _EEC_sphSAL = value
        End Set
    End Property
    Public Property EEC_cylSAL As String
        Get
            Return _EEC_cylSAL
        End Get
        Set(value As String)
            _EEC_cylSAL = value
        End Set
    End Property
    Public Property EEC_pwrSAL As String
        Get
            Return _EEC_pwrSAL
        End Get
        Set(value As String)
            _EEC_pwrSAL = value
        End Set
    End Property
    Public Property EEC_vaSAL As String
        Get
            Return _EEC_vaSAL
        End Get
        Set(value As String)
            _EEC_vaSAL = value
        End Set
    End Property
    Public Property EEC_subaccL As String
        Get
            Return _EEC_subaccL
        End Get
        Set(value As String)
            _EEC_subaccL = value
        End Set
    End Property
    Public Property EEC_addpwrSAL As String
        Get
            Return _EEC_addpwrSAL
        End Get
        Set(value As String)
            _EEC_addpwrSAL = value
        End Set
    End Property
    Public Property EEC_addvaSAL As String
        Get
            Return _EEC_addvaSAL
        End Get
        Set(value As String)
            _EEC_addvaSAL = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 until assigned.
    ''' </summary>
    Public Property EEN_lenssug As Integer
        Get
            ' Returns the Integer lens suggestion, 0 until set.
            Return _EEN_lenssug
        End Get
        Set(value As Integer)
            _EEN_lenssug = value
        End Set
    End Property
    ''' <summary>
    ''' Returns "" on a new record. softoricR is a separate property.
    ''' </summary>
    Public Property EEC_softR As String
        Get
            Return _EEC_softR
        End Get
        Set(value As String)
            _EEC_softR = value
        End Set
    End Property
    Public Property EEC_softoricR As String
        Get
            Return _EEC_softoricR
        End Get
        Set(value As String)
            _EEC_softoricR = value
        End Set
    End Property
    Public Property EEC_softL As String
        Get
            Return _EEC_softL
        End Get
        Set(value As String)
            _EEC_softL = value
        End Set
    End Property
    Public Property EEC_softoricL As String
        Get
            Return _EEC_softoricL
        End Get
        Set(value As String)
            _EEC_softoricL = value
        End Set
    End Property
    Public Property EEC_sphtrialR As String
        Get
            Return _EEC_sphtrialR
        End Get
        Set(value As String)
            _EEC_sphtrialR = value
        End Set
    End Property
    Public Property EEC_cyltrialR As String
        Get
            Return _EEC_cyltrialR
        End Get
        Set(value As String)
            _EEC_cyltrialR = value
        End Set
    End Property
    Public Property EEC_pwrtrialR As String
        Get
            Return _EEC_pwrtrialR
        End Get
        Set(value As String)
            _EEC_pwrtrialR = value
        End Set
    End Property
    Public Property EEC_vatrialR As String
        Get
            Return _EEC_vatrialR
        End Get
        Set(value As String)
            _EEC_vatrialR = value
        End Set
    End Property
    ''' <summary>
    ''' Ends in OD while its neighbours end in R. EEC_lensOS is its L partner.
    ''' </summary>
    Public Property EEC_lensOD As String
        Get
            Return _EEC_lensOD
        End Get
        Set(value As String)
            _EEC_lensOD = value
        End Set
    End Property
    Public Property EEC_addpwrR As String
        Get
            Return _EEC_addpwrR
        End Get
        Set(value As String)
            _EEC_addpwrR = value
        End Set
    End Property
    Public Property EEC_addvaR As String
        Get
            Return _EEC_addvaR
        End Get
        Set(value As String)
            _EEC_addvaR = value
        End Set
    End Property
    Public Property EEC_sphtrialL As String
        Get
            Return _EEC_sphtrialL
        End Get
        Set(value As String)
            _EEC_sphtrialL = value
        End Set
    End Property
    Public Property EEC_cyltrialL As String
        Get
            Return _EEC_cyltrialL
        End Get
        Set(value As String)
            _EEC_cyltrialL = value
        End Set
    End Property
    Public Property EEC_pwrtrialL As String
        Get
            Return _EEC_pwrtrialL
        End Get
        Set(value As String)
            _EEC_pwrtrialL = value
        End Set
    End Property
    Public Property EEC_vatrialL As String
        Get
            Return _EEC_vatrialL
        End Get
        Set(value As String)
            _EEC_vatrialL = value
        End Set
    End Property
    Public Property EEC_lensOS As String
        Get
            Return _EEC_lensOS
        End Get
        Set(value As String)
            _EEC_lensOS = value
        End Set
    End Property
    Public Property EEC_addpwrL As String
        Get
            Return _EEC_addpwrL
        End Get
        Set(value As String)
            _EEC_addpwrL = value
        End Set
    End Property
    Public Property EEC_addvaL As String
        Get
            Return _EEC_addvaL
        End Get
        Set(value As String)
            _EEC_addvaL = value
        End Set
    End Property
    Public Property EEC_centR As String
        Get
            Return _EEC_centR
        End Get
        Set(value As String)
            _EEC_centR = value
        End Set
    End Property
    Public Property EEC_centL As String
        Get
            Return _EEC_centL
        End Get
        Set(value As String)
            _EEC_centL = value
        End Set
    End Property
    Public Property EEC_coverageR As String
        Get
            Return _EEC_coverageR
        End Get
        Set(value As String)
            _EEC_coverageR = value
        End Set
    End Property
    Public Property EEC_coverageL As String
        Get
            Return _EEC_coverageL
        End Get
        Set(value As String)
            _EEC_coverageL = value
        End Set
    End Property
    Public Property EEC_movementR As String
        Get
            Return _EEC_movementR
        End Get
        Set(value As String)
            _EEC_movementR = value
        End Set
    End Property
    Public Property EEC_movementL As String
        Get
            Return _EEC_movementL
        End Get
        Set(value As String)
            _EEC_movementL = value
        End Set
    End Property
    Public Property EEC_lenscommnt As String
        Get
            Return _EEC_lenscommnt
        End Get
        Set(value As String)
            _EEC_lenscommnt = value
        End Set
    End Property
    ''' <summary>
    ''' First of the soft-lens brand block, separate from EEC_brndR and EEC_rosekbrndR.
    ''' </summary>
    Public Property EEC_softbrndR As String
        Get
            Return _EEC_softbrndR
        End Get
        Set(value As String)
            _EEC_softbrndR = value
        End Set
    End Property
    Public Property EEC_softbaseR As String
        Get
            Return _EEC_softbaseR
        End Get
        Set(value As String)
            _EEC_softbaseR = value
        End Set
    End Property
    Public Property EEC_softpowerR As String
        Get
            Return _EEC_softpowerR
        End Get
        Set(value As String)
            _EEC_softpowerR = value
        End Set
    End Property
    Public Property EEC_softdiamtrR As String
        Get
            Return _EEC_softdiamtrR
        End Get
        Set(value As String)
            _EEC_softdiamtrR = value
        End Set
    End Property
    Public Property EEC_softbrndL As String
        Get
            Return _EEC_softbrndL
        End Get
        Set(value As String)
            _EEC_softbrndL = value
        End Set
    End Property
    Public Property EEC_softbaseL As String
        Get
            Return _EEC_softbaseL
        End Get
        Set(value As String)
            _EEC_softbaseL = value
        End Set
    End Property
    Public Property EEC_softpowerL As String
        Get
            Return _EEC_softpowerL
        End Get
        Set(value As String)
            _EEC_softpowerL = value
        End Set
    End Property
    Public Property EEC_softdiamtrL As String
        Get
            Return _EEC_softdiamtrL
        End Get
        Set(value As String)
            _EEC_softdiamtrL = value
        End Set
    End Property
    ''' <summary>
    ''' First of the RoseK properties. Each of the eight R/L strings and the comment is stored
    ''' alone.
    ''' </summary>
    Public Property EEC_RoseKcentR As String
        Get
            Return _EEC_RoseKcentR
        End Get
        Set(value As String)
            _EEC_RoseKcentR = value
        End Set
    End Property
    Public Property EEC_RoseKcentL As String
        Get
            Return _EEC_RoseKcentL
        End Get
        Set(value As String)
            _EEC_RoseKcentL = value
        End Set
    End Property
    Public Property EEC_RoseKstabR As String
        Get
            Return _EEC_RoseKstabR
        End Get
        Set(value As String)
            _EEC_RoseKstabR = value
        End Set
    End Property
    Public Property EEC_RoseKstabL As String
        Get
            Return _EEC_RoseKstabL
        End Get
        Set(value As String)
            _EEC_RoseKstabL = value
        End Set
    End Property
    Public Property EEC_RoseKmovR As String
        Get
            Return _EEC_RoseKmovR
        End Get
        Set(value As String)
            _EEC_RoseKmovR = value
        End Set
    End Property
    Public Property EEC_RoseKmovL As String
        Get
            Return _EEC_RoseKmovL
        End Get
        Set(value As String)
            _EEC_RoseKmovL = value
        End Set
    End Property
    Public Property EEC_RoseKstatR As String
        Get
            Return _EEC_RoseKstatR
        End Get
        Set(value As String)
            _EEC_RoseKstatR = value
        End Set
    End Property
    Public Property EEC_RoseKstatL As String
        Get
            Return _EEC_RoseKstatL
        End Get
        Set(value As String)
            _EEC_RoseKstatL = value
        End Set
    End Property
    Public Property EEC_RoseKcomment As String
        Get
            Return _EEC_RoseKcomment
        End Get
        Set(value As String)
            _EEC_RoseKcomment = value
        End Set
    End Property
    ''' <summary>
    ''' First of the Over block. It has no subacc field, unlike the SA block.
    ''' </summary>
    Public Property EEC_sphOverR As String
        Get
            Return _EEC_sphOverR
        End Get
        Set(value As String)
            _EEC_sphOverR = value
        End Set
    End Property
    Public Property EEC_cylOverR As String
        Get
            Return _EEC_cylOverR
        End Get
        Set(value As String)
            _EEC_cylOverR = value
        End Set
    End Property
    Public Property EEC_pwrOverR As String
        Get
            Return _EEC_pwrOverR
        End Get
        Set(value As String)
            _EEC_pwrOverR = value
        End Set
    End Property
    Public Property EEC_vaOverR As String
        Get
            Return _EEC_vaOverR
        End Get
        Set(value As String)
            _EEC_vaOverR = value
        End Set
    End Property
    Public Property EEC_addpwroverR As String
        Get
            Return _EEC_addpwroverR
        End Get
        Set(value As String)
            _EEC_addpwroverR = value
        End Set
    End Property
    Public Property EEC_addvaoverR As String
        Get
            Return _EEC_addvaoverR
        End Get
        Set(value As String)
            _EEC_addvaoverR = value
        End Set
    End Property
    Public Property EEC_sphOverL As String
        Get
            Return _EEC_sphOverL
        End Get
        Set(value As String)
            _EEC_sphOverL = value
        End Set
    End Property
    Public Property EEC_cylOverL As String
        Get
            Return _EEC_cylOverL
        End Get
        Set(value As String)
            _EEC_cylOverL = value
        End Set
    End Property
    Public Property EEC_pwrOverL As String
        Get
            Return _EEC_pwrOverL
        End Get
        Set(value As String)
            _EEC_pwrOverL = value
        End Set
    End Property
    Public Property EEC_vaOverL As String
        Get
            Return _EEC_vaOverL
        End Get
        Set(value As String)
            _EEC_vaOverL = value
        End Set
    End Property
    Public Property EEC_addpwroverL As String
        Get
            Return _EEC_addpwroverL
        End Get
        Set(value As String)
            _EEC_addpwroverL = value
        End Set
    End Property
    Public Property EEC_addvaoverL As String
        Get
            Return _EEC_addvaoverL
        End Get
        Set(value As String)
            _EEC_addvaoverL = value
        End Set
    End Property
    ''' <summary>
    ''' First of the rosek brand block, the third brand/base/power/diameter set.
    ''' </summary>
    Public Property EEC_rosekbrndR As String
        Get
            Return _EEC_rosekbrndR
        End Get
        Set(value As String)
            _EEC_rosekbrndR = value
        End Set
    End Property
    Public Property EEC_rosekbaseR As String
        Get
            Return _EEC_rosekbaseR
        End Get
        Set(value As String)
            _EEC_rosekbaseR = value
        End Set
    End Property
    Public Property EEC_rosekpowerR As String
        Get
            Return _EEC_rosekpowerR
        End Get
        Set(value As String)
            _EEC_rosekpowerR = value
        End Set
    End Property
    Public Property EEC_rosekdiamtrR As String
        Get
            Return _EEC_rosekdiamtrR
        End Get
        Set(value As String)
            _EEC_rosekdiamtrR = value
        End Set
    End Property
    Public Property EEC_rosekbrndL As String
        Get
            Return _EEC_rosekbrndL
        End Get
        Set(value As String)
            _EEC_rosekbrndL = value
        End Set
    End Property
    Public Property EEC_rosekbaseL As String
        Get
            Return _EEC_rosekbaseL
        End Get
        Set(value As String)
            _EEC_rosekbaseL = value
        End Set
    End Property
    Public Property EEC_rosekpowerL As String
        Get
            Return _EEC_rosekpowerL
        End Get
        Set(value As String)
            _EEC_rosekpowerL = value
        End Set
    End Property
    Public Property EEC_rosekdiamtrL As String
        Get
            Return _EEC_rosekdiamtrL
        End Get
        Set(value As String)
            _EEC_rosekdiamtrL = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the R tbut text, "" until set.
    ''' </summary>
    Public Property EEC_tbutR As String
        Get
            Return _EEC_tbutR
        End Get
        Set(value As String)
            _EEC_tbutR = value
        End Set
    End Property
    Public Property EEC_tbutL As String
        Get
            Return _EEC_tbutL
        End Get
        Set(value As String)
            _EEC_tbutL = value
        End Set
    End Property
    Public Property EEC_lissamineR As String
        Get
            Return _EEC_lissamineR
        End Get
        Set(value As String)
            _EEC_lissamineR = value
        End Set
    End Property
    Public Property EEC_lissamineL As String
        Get
            Return _EEC_lissamineL
        End Get
        Set(value As String)
            _EEC_lissamineL = value
        End Set
    End Property
    ''' <summary>
    ''' A String, independent of the Integer EEN_SchimerTestOD.
    ''' </summary>
    Public Property EEC_schirmerR As String
        Get
            ' Returns the Schirmer text, which may differ from the Integer EEN_SchimerTestOD.
            Return _EEC_schirmerR
        End Get
        Set(value As String)
            _EEC_schirmerR = value
        End Set
    End Property
    Public Property EEC_schirmerL As String
        Get
            Return _EEC_schirmerL
        End Get
        Set(value As String)
            _EEC_schirmerL = value
        End Set
    End Property
    ''' <summary>
    ''' A single comment shared by the tbut, lissamine and Schirmer pairs.
    ''' </summary>
    Public Property EEC_dryeyecomment As String
        Get
            Return _EEC_dryeyecomment
        End Get
        Set(value As String)
            _EEC_dryeyecomment = value
        End Set
    End Property
    Public Property EEC_oculardiagR As String
        Get
            Return _EEC_oculardiagR
        End Get
        Set(value As String)
            _EEC_oculardiagR = value
        End Set
    End Property
    Public Property EEC_oculardiagL As String
        Get
            Return _EEC_oculardiagL
        End Get
        Set(value As String)
            _EEC_oculardiagL = value
        End Set
    End Property
    Public Property EEC_mobility As String
        Get
            Return _EEC_mobility
        End Get
        Set(value As String)
            _EEC_mobility = value
        End Set
    End Property
    Public Property EEC_patientneed As String
        Get
            Return _EEC_patientneed
        End Get
        Set(value As String)
            _EEC_patientneed = value
        End Set
    End Property
    Public Property EEC_trialdis As String
        Get
            Return _EEC_trialdis
        End Get
        Set(value As String)
            _EEC_trialdis = value
        End Set
    End Property
    Public Property EEC_trialnear As String
        Get
            Return _EEC_trialnear
        End Get
        Set(value As String)
            _EEC_trialnear = value
        End Set
    End Property
    ''' <summary>
    ''' A single string for the record, returned exactly as stored.
    ''' </summary>
    Public Property EEC_finalpres As String
        Get
            Return _EEC_finalpres
        End Get
        Set(value As String)
            _EEC_finalpres = value
        End Set
    End Property
    Public Property EEC_lvadispened As String
        Get
            Return _EEC_lvadispened
        End Get
        Set(value As String)
            _EEC_lvadispened = value
        End Set
    End Property
    Public Property EEC_lvacomments As String
        Get
            Return _EEC_lvacomments
        End Get
        Set(value As String)
            _EEC_lvacomments = value
        End Set
    End Property
    Public Property EEC_heightR As String
        Get
            Return _EEC_heightR
        End Get
        Set(value As String)
            _EEC_heightR = value
        End Set
    End Property
    Public Property EEC_heightL As String
        Get
            Return _EEC_heightL
        End Get
        Set(value As String)
            _EEC_heightL = value
        End Set
    End Property
    Public Property EEC_widthR As String
        Get
            Return _EEC_widthR
        End Get
        Set(value As String)
            _EEC_widthR = value
        End Set
    End Property
    Public Property EEC_widthL As String
        Get
            Return _EEC_widthL
        End Get
        Set(value As String)
            _EEC_widthL = value
        End Set
    End Property
    ''' <summary>
    ''' mrd1 for R. mrd2 is a separate pair two properties down.
    ''' </summary>
    Public Property EEC_mrd1R As String
        Get
            Return _EEC_mrd1R
        End Get
        Set(value As String)
            _EEC_mrd1R = value
        End Set
    End Property
    Public Property EEC_mrd1L As String
        Get
            Return _EEC_mrd1L
        End Get
        Set(value As String)
            _EEC_mrd1L = value
        End Set
    End Property
    Public Property EEC_mrd2R As String
        Get
            Return _EEC_mrd2R
        End Get
        Set(value As String)
            _EEC_mrd2R = value
        End Set
    End Property
    Public Property EEC_mrd2L As String
        Get
            Return _EEC_mrd2L
        End Get
        Set(value As String)
            _EEC_mrd2L = value
        End Set
    End Property
    Public Property EEC_lpsR As String
        Get
            Return _EEC_lpsR
        End Get
        Set(value As String)
            _EEC_lpsR = value
        End Set
    End Property
    Public Property EEC_lpsL As String
        Get
            Return _EEC_lpsL
        End Get
        Set(value As String)
            _EEC_lpsL = value
        End Set
    End Property
    Public Property EEC_contrastsensR As String
        Get
            Return _EEC_contrastsensR
        End Get
        Set(value As String)
            _EEC_contrastsensR = value
        End Set
    End Property
    Public Property EEC_contrastsensL As String
        Get
            Return _EEC_contrastsensL
        End Get
        Set(value As String)
            _EEC_contrastsensL = value
        End Set
    End Property
    ''' <summary>
    ''' A String, independent of the Integer EEN_COLORVISIONRE.
    ''' </summary>
    Public Property EEC_colourvisionR As String
        Get
            ' Returns "" on a new record, while EEN_COLORVISIONRE reads 0.
            Return _EEC_colourvisionR
        End Get
        Set(value As String)
            _EEC_colourvisionR = value
        End Set
    End Property
    Public Property EEC_colourvisionL As String
        Get
            Return _EEC_colourvisionL
        End Get
        Set(value As String)
            _EEC_colourvisionL = value
        End Set
    End Property
    Public Property EEC_eomR As String
        Get
            Return _EEC_eomR
        End Get
        Set(value As String)
            _EEC_eomR = value
        End Set
    End Property
    Public Property EEC_eomL As String
        Get
            Return _EEC_eomL
        End Get
        Set(value As String)
            _EEC_eomL = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the R Hertel text. Its L partner follows.
    ''' </summary>
    Public Property EEC_hertelexopthR As String
        Get
            Return _EEC_hertelexopthR
        End Get
        Set(value As String)
            _EEC_hertelexopthR = value
        End Set
    End Property
    Public Property EEC_hertelexopthL As String
        Get
            Return _EEC_hertelexopthL
        End Get
        Set(value As String)
            _EEC_hertelexopthL = value
        End Set
    End Property
    Public Property EEC_pupilReacR As String
        Get
            Return _EEC_pupilReacR
        End Get
        Set(value As String)
            _EEC_pupilReacR = value
        End Set
    End Property
    ''' <summary>
    ''' Last of the per-side string properties. Like the others it stores the value as given.
    ''' </summary>
    Public Property EEC_pupilReacL As String
        Get
            Return _EEC_pupilReacL
        End Get
        Set(value As String)
            _EEC_pupilReacL = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned, because the constructor does not set _IPNo.
    ''' </summary>
    Public Property IPNo As String
        Get
            ' Returns Nothing on a new record. In Visual Basic, IPNo = "" is True then, while
            ' IPNo.Length throws.
            Return _IPNo
        End Get
        Set(value As String)
            ' Stores the value as is. This is the only string after the identity block that the
            ' constructor leaves at Nothing.
            _IPNo = value
        End Set
    End Property
   
End Class
