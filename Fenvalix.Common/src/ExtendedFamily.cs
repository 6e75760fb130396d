using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Fenvalix.Common;

// EFamilyRole and EFamilySourceType: see EFamilyRole.cs and EFamilySourceType.cs (one definition each).
public class SubjectInfo
{
	public long SubjectID { get; set; }
	public string Name { get; set; }
	public EFamilyRole FamilyRole { get; set; }
	public string RoleDesc { get; set; }
	public string InfoRecYr { get; set; }
}

/// <summary>
/// One family group taken from a single record. Subjects is keyed by subject ID, so each subject
/// appears once per entity.
/// </summary>
public class FamilyEntity
{
	public EFamilySourceType SourceType { get; set; }
	public long InfoRecID { get; set; }
	public int InfoRecYear {get;set;}
	/// <summary>
	/// A public field, not a property, so some data-binding and serialization paths will not see
	/// it.
	/// </summary>
	public Dictionary<long, SubjectInfo> Subjects = new();
}

/// <summary>
/// All family groups a primary subject belongs to, plus a merged view. CompositeFamily starts null
/// until assigned.
/// </summary>
public class ExtendedFamily
{
	public long PrimarySubjectID { get; set; }
	public string PrimarySubjectName { get; set; }
	public bool ShowAsHead { set; get;}
	// Multiple records of which subject is part of a family group
	public ObservableCollection<FamilyEntity> FamilyEntities { get; set; } = new();

	public FamilyEntity CompositeFamily { get; set; }
}
