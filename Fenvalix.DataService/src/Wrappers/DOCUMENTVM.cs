/*
 * Exposes each column of a DOCUMENT model as a property of a wrapper built on
 * ModelWrapper<DOCUMENT>, so callers read and write the model through the base class rather than
 * touching it directly. Every column follows one pattern: a get/set property that delegates to
 * GetValue and SetValue, an OriginalValue property that asks GetOriginalValue for the same name,
 * and an IsChanged flag from GetIsChanged. The wrapper holds no state of its own. All current
 * values, original values and change flags come from the base class, which receives the model in
 * the constructor.
 */
using System;


namespace Fenvalix.DataService.Wrappers
{
    using Fenvalix.Models;
/// <summary>
/// Adds no fields or logic beyond the per-column members. To add a column, copy a region and change
/// the property name and the type argument in all three of its members.
/// </summary>
public class DOCUMENTVM : ModelWrapper<DOCUMENT>
{
/// <summary>
/// The model is handed straight to the base constructor. No column is read or copied here, so every
/// later read or write goes through whatever the base class keeps for that instance.
/// </summary>
public DOCUMENTVM(DOCUMENT model) : base(model) { }
#region DOCUMENTID
/// <summary>
/// Unlike most identifier columns below, this one is a non-nullable long, so the getter can never
/// return null. The type argument must stay long in both this property and DOCUMENTIDOriginalValue.
/// </summary>
public long DOCUMENTID
{
  // GetValue and SetValue are called without a property name. The members below pass
  // nameof(DOCUMENTID) instead, which keeps them tied to this property if it is renamed.
  get { return GetValue<long>();}
  set { SetValue(value); }
}

/// <summary>
/// Uses the same type argument as the property, so the current and original values can be compared
/// directly without conversion.
/// </summary>
public long DOCUMENTIDOriginalValue => 
   GetOriginalValue<long>(nameof(DOCUMENTID));
/// <summary>
/// GetIsChanged takes only the name and no type argument, so this member needs no edit when the
/// column type changes.
/// </summary>
public bool DOCUMENTIDIsChanged => GetIsChanged(nameof(DOCUMENTID));
#endregion
#region TEMPLATECODE
/// <summary>
/// Nullable, like the other code and id columns here, so null is a legal current value and a legal
/// original value.
/// </summary>
public long? TEMPLATECODE
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? TEMPLATECODEOriginalValue => 
   GetOriginalValue<long?>(nameof(TEMPLATECODE));
public bool TEMPLATECODEIsChanged => GetIsChanged(nameof(TEMPLATECODE));
#endregion
#region REPOSITORYID
public long? REPOSITORYID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? REPOSITORYIDOriginalValue => 
   GetOriginalValue<long?>(nameof(REPOSITORYID));
public bool REPOSITORYIDIsChanged => GetIsChanged(nameof(REPOSITORYID));
#endregion
#region SOURCEID
/// <summary>
/// Another independent nullable id. The wrapper does not check that it refers to anything.
/// </summary>
public long? SOURCEID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? SOURCEIDOriginalValue => 
   GetOriginalValue<long?>(nameof(SOURCEID));
public bool SOURCEIDIsChanged => GetIsChanged(nameof(SOURCEID));
#endregion
#region DESCRIPTION
/// <summary>
/// String columns pass null and empty text through unchanged. No trimming or length check happens
/// in the setter.
/// </summary>
public string DESCRIPTION
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string DESCRIPTIONOriginalValue => 
   GetOriginalValue<string>(nameof(DESCRIPTION));
public bool DESCRIPTIONIsChanged => GetIsChanged(nameof(DESCRIPTION));
#endregion
#region USERFILEID
public string USERFILEID
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string USERFILEIDOriginalValue => 
   GetOriginalValue<string>(nameof(USERFILEID));
public bool USERFILEIDIsChanged => GetIsChanged(nameof(USERFILEID));
#endregion
#region YEAR
/// <summary>
/// YEAR, DAY and SORTDATE are strings while MONTH is short?, so the date parts do not share one
/// type. Comparing or combining them needs conversion, and none is done here.
/// </summary>
public string YEAR
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string YEAROriginalValue => 
   GetOriginalValue<string>(nameof(YEAR));
public bool YEARIsChanged => GetIsChanged(nameof(YEAR));
#endregion
#region MONTH
/// <summary>
/// The only short? column. Its setter accepts any short or null, with no range check on the number.
/// </summary>
public short? MONTH
{
  get { return GetValue<short?>();}
  set { SetValue(value); }
}

public short? MONTHOriginalValue => 
   GetOriginalValue<short?>(nameof(MONTH));
public bool MONTHIsChanged => GetIsChanged(nameof(MONTH));
#endregion
#region DAY
public string DAY
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string DAYOriginalValue => 
   GetOriginalValue<string>(nameof(DAY));
public bool DAYIsChanged => GetIsChanged(nameof(DAY));
#endregion
#region SORTDATE
/// <summary>
/// Kept as text, so any ordering by this value is string ordering unless a caller converts it.
/// </summary>
public string SORTDATE
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string SORTDATEOriginalValue => 
   GetOriginalValue<string>(nameof(SORTDATE));
public bool SORTDATEIsChanged => GetIsChanged(nameof(SORTDATE));
#endregion
#region EVENTTYPECODE
public long? EVENTTYPECODE
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? EVENTTYPECODEOriginalValue => 
   GetOriginalValue<long?>(nameof(EVENTTYPECODE));
public bool EVENTTYPECODEIsChanged => GetIsChanged(nameof(EVENTTYPECODE));
#endregion
#region SUBEVENTID
public long? SUBEVENTID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? SUBEVENTIDOriginalValue => 
   GetOriginalValue<long?>(nameof(SUBEVENTID));
public bool SUBEVENTIDIsChanged => GetIsChanged(nameof(SUBEVENTID));
#endregion
#region ADM0PLACEPARTID
/// <summary>
/// Six place part ids, ADM0 through ADM5, are each wrapped separately with the same pattern. They
/// are independent properties, and nothing here enforces any relation or order between them.
/// </summary>
public long? ADM0PLACEPARTID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? ADM0PLACEPARTIDOriginalValue => 
   GetOriginalValue<long?>(nameof(ADM0PLACEPARTID));
public bool ADM0PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM0PLACEPARTID));
#endregion
#region ADM1PLACEPARTID
public long? ADM1PLACEPARTID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? ADM1PLACEPARTIDOriginalValue => 
   GetOriginalValue<long?>(nameof(ADM1PLACEPARTID));
public bool ADM1PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM1PLACEPARTID));
#endregion
#region ADM2PLACEPARTID
public long? ADM2PLACEPARTID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? ADM2PLACEPARTIDOriginalValue => 
   GetOriginalValue<long?>(nameof(ADM2PLACEPARTID));
public bool ADM2PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM2PLACEPARTID));
#endregion
#region ADM3PLACEPARTID
public long? ADM3PLACEPARTID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? ADM3PLACEPARTIDOriginalValue => 
   GetOriginalValue<long?>(nameof(ADM3PLACEPARTID));
public bool ADM3PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM3PLACEPARTID));
#endregion
#region ADM4PLACEPARTID
public long? ADM4PLACEPARTID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? ADM4PLACEPARTIDOriginalValue => 
   GetOriginalValue<long?>(nameof(ADM4PLACEPARTID));
public bool ADM4PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM4PLACEPARTID));
#endregion
#region ADM5PLACEPARTID
/// <summary>
/// The last of the six levels. Setting it does not clear or change the lower levels.
/// </summary>
public long? ADM5PLACEPARTID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? ADM5PLACEPARTIDOriginalValue => 
   GetOriginalValue<long?>(nameof(ADM5PLACEPARTID));
public bool ADM5PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM5PLACEPARTID));
#endregion
#region VENUENAME1ID
/// <summary>
/// Two separate venue ids. Each has its own original value and change flag, so one can change
/// without the other.
/// </summary>
public long? VENUENAME1ID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? VENUENAME1IDOriginalValue => 
   GetOriginalValue<long?>(nameof(VENUENAME1ID));
public bool VENUENAME1IDIsChanged => GetIsChanged(nameof(VENUENAME1ID));
#endregion
#region VENUENAME2ID
public long? VENUENAME2ID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? VENUENAME2IDOriginalValue => 
   GetOriginalValue<long?>(nameof(VENUENAME2ID));
public bool VENUENAME2IDIsChanged => GetIsChanged(nameof(VENUENAME2ID));
#endregion
#region PLACESUMMARY
/// <summary>
/// Plain text with no link to the place part ids above. Changing those ids does not update this
/// property, and changing this property does not update them.
/// </summary>
public string PLACESUMMARY
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string PLACESUMMARYOriginalValue => 
   GetOriginalValue<string>(nameof(PLACESUMMARY));
public bool PLACESUMMARYIsChanged => GetIsChanged(nameof(PLACESUMMARY));
#endregion
#region PLACESUMMARYLOCKED
/// <summary>
/// Stored as a non-nullable int rather than a bool. The wrapper passes the number through
/// unchanged, so any meaning of particular values lies outside this class.
/// </summary>
public int PLACESUMMARYLOCKED
{
  get { return GetValue<int>();}
  set { SetValue(value); }
}

public int PLACESUMMARYLOCKEDOriginalValue => 
   GetOriginalValue<int>(nameof(PLACESUMMARYLOCKED));
public bool PLACESUMMARYLOCKEDIsChanged => GetIsChanged(nameof(PLACESUMMARYLOCKED));
#endregion
#region PLACELATITUDE
/// <summary>
/// Latitude and longitude are kept as strings, so no numeric parsing or range check happens when
/// they are set.
/// </summary>
public string PLACELATITUDE
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string PLACELATITUDEOriginalValue => 
   GetOriginalValue<string>(nameof(PLACELATITUDE));
public bool PLACELATITUDEIsChanged => GetIsChanged(nameof(PLACELATITUDE));
#endregion
#region PLACELONGITUDE
public string PLACELONGITUDE
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string PLACELONGITUDEOriginalValue => 
   GetOriginalValue<string>(nameof(PLACELONGITUDE));
public bool PLACELONGITUDEIsChanged => GetIsChanged(nameof(PLACELONGITUDE));
#endregion
#region USERFIELD1
/// <summary>
/// USERFIELD1 and USERFIELD2 are free text, wrapped exactly like the other string columns.
/// </summary>
public string USERFIELD1
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string USERFIELD1OriginalValue => 
   GetOriginalValue<string>(nameof(USERFIELD1));
public bool USERFIELD1IsChanged => GetIsChanged(nameof(USERFIELD1));
#endregion
#region USERFIELD2
public string USERFIELD2
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string USERFIELD2OriginalValue => 
   GetOriginalValue<string>(nameof(USERFIELD2));
public bool USERFIELD2IsChanged => GetIsChanged(nameof(USERFIELD2));
#endregion
#region SUBJECT
public string SUBJECT
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string SUBJECTOriginalValue => 
   GetOriginalValue<string>(nameof(SUBJECT));
public bool SUBJECTIsChanged => GetIsChanged(nameof(SUBJECT));
#endregion
#region INFORMANT
public string INFORMANT
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string INFORMANTOriginalValue => 
   GetOriginalValue<string>(nameof(INFORMANT));
public bool INFORMANTIsChanged => GetIsChanged(nameof(INFORMANT));
#endregion
#region RECIPIENT
public string RECIPIENT
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string RECIPIENTOriginalValue => 
   GetOriginalValue<string>(nameof(RECIPIENT));
public bool RECIPIENTIsChanged => GetIsChanged(nameof(RECIPIENT));
#endregion
#region FILEPATH
/// <summary>
/// The path is stored as given. The wrapper does not check that the file exists or normalise
/// separators.
/// </summary>
public string FILEPATH
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string FILEPATHOriginalValue => 
   GetOriginalValue<string>(nameof(FILEPATH));
public bool FILEPATHIsChanged => GetIsChanged(nameof(FILEPATH));
#endregion
#region PRIMARYMEDIAID
public long? PRIMARYMEDIAID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? PRIMARYMEDIAIDOriginalValue => 
   GetOriginalValue<long?>(nameof(PRIMARYMEDIAID));
public bool PRIMARYMEDIAIDIsChanged => GetIsChanged(nameof(PRIMARYMEDIAID));
#endregion
#region ACCESSDATE
/// <summary>
/// Unlike CREATEDDATE and UPDATEDDATE, this date-named column is a long?, not DateTime?, so its
/// value is passed through as a number.
/// </summary>
public long? ACCESSDATE
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? ACCESSDATEOriginalValue => 
   GetOriginalValue<long?>(nameof(ACCESSDATE));
public bool ACCESSDATEIsChanged => GetIsChanged(nameof(ACCESSDATE));
#endregion
#region REMARKS
public string REMARKS
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string REMARKSOriginalValue => 
   GetOriginalValue<string>(nameof(REMARKS));
public bool REMARKSIsChanged => GetIsChanged(nameof(REMARKS));
#endregion
#region AUTHORED
/// <summary>
/// AUTHORED and ORIGINALITY are nullable ints with no range limits enforced here.
/// </summary>
public int? AUTHORED
{
  get { return GetValue<int?>();}
  set { SetValue(value); }
}

public int? AUTHOREDOriginalValue => 
   GetOriginalValue<int?>(nameof(AUTHORED));
public bool AUTHOREDIsChanged => GetIsChanged(nameof(AUTHORED));
#endregion
#region ORIGINALITY
public int? ORIGINALITY
{
  get { return GetValue<int?>();}
  set { SetValue(value); }
}

public int? ORIGINALITYOriginalValue => 
   GetOriginalValue<int?>(nameof(ORIGINALITY));
public bool ORIGINALITYIsChanged => GetIsChanged(nameof(ORIGINALITY));
#endregion
#region CUSTOMCOLUMNS
/// <summary>
/// Held as one string. Any structure inside it is not parsed by this wrapper.
/// </summary>
public string CUSTOMCOLUMNS
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string CUSTOMCOLUMNSOriginalValue => 
   GetOriginalValue<string>(nameof(CUSTOMCOLUMNS));
public bool CUSTOMCOLUMNSIsChanged => GetIsChanged(nameof(CUSTOMCOLUMNS));
#endregion
#region USERRATING
/// <summary>
/// A nullable long with no bounds check, so any value or null is accepted.
/// </summary>
public long? USERRATING
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? USERRATINGOriginalValue => 
   GetOriginalValue<long?>(nameof(USERRATING));
public bool USERRATINGIsChanged => GetIsChanged(nameof(USERRATING));
#endregion
#region URL
public string URL
{
  get { return GetValue<string>();}
  set { SetValue(value); }
}

public string URLOriginalValue => 
   GetOriginalValue<string>(nameof(URL));
public bool URLIsChanged => GetIsChanged(nameof(URL));
#endregion
#region CREATEDBYID
/// <summary>
/// The audit columns are ordinary settable properties. Nothing in this class fills them in, so
/// setting them is left to callers.
/// </summary>
public long? CREATEDBYID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? CREATEDBYIDOriginalValue => 
   GetOriginalValue<long?>(nameof(CREATEDBYID));
public bool CREATEDBYIDIsChanged => GetIsChanged(nameof(CREATEDBYID));
#endregion
#region CREATEDDATE
/// <summary>
/// DateTime? is passed through without any conversion of kind or time zone.
/// </summary>
public DateTime? CREATEDDATE
{
  get { return GetValue<DateTime?>();}
  set { SetValue(value); }
}

public DateTime? CREATEDDATEOriginalValue => 
   GetOriginalValue<DateTime?>(nameof(CREATEDDATE));
public bool CREATEDDATEIsChanged => GetIsChanged(nameof(CREATEDDATE));
#endregion
#region UPDATEDBYID
public long? UPDATEDBYID
{
  get { return GetValue<long?>();}
  set { SetValue(value); }
}

public long? UPDATEDBYIDOriginalValue => 
   GetOriginalValue<long?>(nameof(UPDATEDBYID));
public bool UPDATEDBYIDIsChanged => GetIsChanged(nameof(UPDATEDBYID));
#endregion
#region UPDATEDDATE
/// <summary>
/// Like CREATEDDATE, it has its own original value and change flag, so an edit to it shows up in
/// UPDATEDDATEIsChanged alone.
/// </summary>
public DateTime? UPDATEDDATE
{
  get { return GetValue<DateTime?>();}
  set { SetValue(value); }
}

public DateTime? UPDATEDDATEOriginalValue => 
   GetOriginalValue<DateTime?>(nameof(UPDATEDDATE));
public bool UPDATEDDATEIsChanged => GetIsChanged(nameof(UPDATEDDATE));
#endregion
}
}
