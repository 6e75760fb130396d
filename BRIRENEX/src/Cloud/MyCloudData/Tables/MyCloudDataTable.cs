/*
 * Client-side view of one remote table: it keeps the table's id, name, owner details and
 * permissions, and does its work through the service held by MyCloudDataContext. Metadata and
 * per-field lookup data are fetched lazily on first access and cached until they are invalidated,
 * which SaveMetaData also does. Query builds a fresh request from the current paging, filters and
 * sorting and sends it straight to the service. Entity edits go into a private entity collection
 * that SaveEntities saves. Shares are read and written through the service by table id each time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRENEX.Cloud.MyCloudData.Entities;
using BRIRENEX.Cloud.MyCloudData.LookupData;
using BRIRENEX.Cloud.MyCloudData.MetaData;
using BRIRENEX.Cloud.MyCloudData.Shares;
using BRIRENEX.Cloud.MyCloudData.ServiceModel.Tables;

namespace BRIRENEX.Cloud.MyCloudData.Tables
{
	public class MyCloudDataTable
	{
		/// <summary>
		/// Cached metadata. It is null until MetaData first loads it, and null again after
		/// InvalidateCachedMetaData.
		/// </summary>
		private MyCloudDataTableMetaData metaData;
		/// <summary>
		/// Lookup pairs per field name, built by LoadLookupData. Null means the pairs are not
		/// loaded yet or have been invalidated.
		/// </summary>
		private Dictionary<string, LookupDataCollection> lookupFieldList;
		/// <summary>
		/// Created on the first read of Filters, because building it needs the metadata's data type
		/// list.
		/// </summary>
		private MyCloudDataEntityFilterCollection filters = null;

		/// <summary>
		/// Builds a table from a name alone, with id 0, owner id 0, the owner flag true and full
		/// CRUD permissions.
		/// </summary>
		internal MyCloudDataTable(string tableName)
			: this(0, tableName, 0, true, MyCloudDataTablePermissions.FromString("CRUD"))
		{
		}

		private MyCloudDataTable(int tableId, string tableName, int ownerId, bool isOwner, MyCloudDataTablePermissions permissions)
		{
			TableId = tableId;
			TableName = tableName;
			OwnerId = ownerId;
			IsOwner = isOwner;
			Permissions = permissions;

			// The entity collection receives the table id at construction, and a fresh sorting
			// collection starts empty.
			Entities = new MyCloudDataEntityCollection(tableId);
			Sorting = new MyCloudDataEntitySortDirectionCollection();
		}

		public int TableId { get; private set; }

		/// <summary>
		/// Update a table name
		/// </summary>
		public string TableName { get; set; }

		/// <summary>
		/// Read Only Property : Owner Id of This table
		/// </summary>
		public int OwnerId { get; private set; }

		/// <summary>
		/// Read Only Property : this user is table owner or not
		/// </summary>
		public bool IsOwner { get; private set; }

		/// <summary>
		/// Read Only Property : Permission of this user on this table : CRUD
		/// </summary>
		public MyCloudDataTablePermissions Permissions { get; private set; }

		/// <summary>
		/// Result Pagination : number of records returned per page
		/// </summary>
		public int PageSize { get; set; }

		/// <summary>
		/// Result Pagination : current page number
		/// </summary>
		public int PageIndex { get; set; }

		/// <summary>
		/// Current loaded entities ( records ) of this table
		/// </summary>
		private MyCloudDataEntityCollection Entities { get; set; }

		/// <summary>
		/// Query filters [ where clause] of current or next quey request
		/// </summary>
		public MyCloudDataEntityFilterCollection Filters
		{
			get
			{
				// The first access reads MetaData, which can call the service. Later reads reuse
				// the same collection, even after InvalidateCachedMetaData.
				return filters ?? (filters = new MyCloudDataEntityFilterCollection(MetaData.DataTypeLookupList));
			}
		}

		/// <summary>
		/// Order By clause of current or next query request
		/// </summary>
		public MyCloudDataEntitySortDirectionCollection Sorting { get; set; }

		/// <summary>
		/// Contains table metadata - fields definitions and other information about the table 
		/// </summary>
		public MyCloudDataTableMetaData MetaData
		{
			get
			{
				// Loaded through the service on the first read and then kept. It throws if
				// MyCloudDataContext has no service set.
				return metaData
					?? (metaData = MyCloudDataContext.Service.GetTableMetaData(TableId));
			}
		}

		private Dictionary<string, LookupDataCollection> LookupValuesDictionary
		{
			get
			{
				// LoadLookupData returns a dictionary even when nothing loads, so once built this
				// stays non-null until InvalidateCachedLookupData runs.
				return lookupFieldList ?? (lookupFieldList = LoadLookupData());
			}
		}

		public LookupDataCollection GetFieldLookupData(string fieldName)
		{
			// Asking for a field with no entry throws KeyNotFoundException from the dictionary
			// indexer. A field has no entry when it lacks lookup settings, its lookup table was
			// empty, or loading it failed.
			if (LookupValuesDictionary != null)
				return LookupValuesDictionary[fieldName];
			else
				return null;
		}

		private Dictionary<string, LookupDataCollection> LoadLookupData()
		{
			var lockupValues = new Dictionary<string, LookupDataCollection>();
			foreach (MyCloudDataFieldMetaData f in MetaData.Fields)
			{
				// Only fields with a positive lookup table id and with both a lookup field and a
				// key field set get lookup data.
				if (f.LookupTable != null && f.LookupTable > 0 && !String.IsNullOrEmpty(f.LookupField) && !String.IsNullOrEmpty(f.LookupKeyField))
				{
					// A failure while loading one field is caught and ignored, so that field gets
					// no entry and the loop moves on to the next.
					try
					{
						// Queries the lookup table with only its id set; no filters, sorting or
						// field list are added here.
						MyCloudDataEntityQueryResult lookupEntities = MyCloudDataContext.Service.Query(new MyCloudDataEntityQuery((int)f.LookupTable.Value));
						if (lookupEntities.Any())
						{
							List<KeyValuePair<object, object>> lookupPairs = new List<KeyValuePair<object, object>>();
							foreach (MyCloudDataEntity e in lookupEntities)
							{
								// Each row becomes a pair of (key field value, lookup field
								// value). For example, a row with key 7 and lookup value "Red"
								// gives (7, "Red").
								lookupPairs.Add(new KeyValuePair<object, object>(e.GetValue(f.LookupKeyField), e.GetValue(f.LookupField)));
							}
							// Keyed by this table's field name, so callers look up by their own
							// field rather than by the lookup table's field.
							lockupValues.Add(f.FieldName, new LookupDataCollection(lookupPairs));
						}
					}
					catch (Exception)
					{
					}
				}
			}
			return lockupValues;
		}

		public void InvalidateCachedMetaData()
		{
			metaData = null;
		}

		public void InvalidateCachedLookupData()
		{
			lookupFieldList = null;
		}

		public void SaveMetaData()
		{
			// Saves first, then drops both caches, so the next read refetches the saved state.
			// Lookup data is cleared too because it is built from the fields' lookup settings.
			MetaData.Save();
			InvalidateCachedMetaData();
			InvalidateCachedLookupData();
		}

		public void SaveEntities()
		{
			// Hands the entities gathered through CreateEntity, UpdateEntity and RemoveEntity to
			// the collection's Save.
			Entities.Save();
		}

		public MyCloudDataEntityQueryResult Query(List<string> fields)
		{
			// Each call builds a new query from the current PageSize, PageIndex, Filters and
			// Sorting. Reading Filters here may load metadata, and a null Sorting is replaced by
			// an empty collection.
			var query = new MyCloudDataEntityQuery(TableId)
			{
				PageSize = PageSize,
				PageIndex = PageIndex,
				Fields = fields,
				Filters = Filters,
				Sorting = Sorting ?? new MyCloudDataEntitySortDirectionCollection()
			};
			return MyCloudDataContext.Service.Query(query);
		}

		public MyCloudDataEntityQueryResult Query()
		{
			// Passes a null field list.
			return Query(null);
		}

		public MyCloudDataEntity CreateEntity()
		{
			// Delegates creation to this table's own entity collection.
			return Entities.CreateNew();
		}

		public void UpdateEntity(MyCloudDataEntity entity)
		{
			MyCloudDataEntity entityToDelete = null;
			// Replaces by Id: the first local entity with the same Id is removed and the given one
			// is added, so an Id not held locally is simply added.
			foreach (MyCloudDataEntity e in Entities)
			{
				if (e.Id == entity.Id)
				{
					entityToDelete = e;
					break;
				}
			}

			if (entityToDelete != null)
			{
				Entities.Remove(entityToDelete);
			}

			Entities.Add(entity);
		}

		public void RemoveEntity(long entityId)
		{
			MyCloudDataEntity entityToDelete = null;

			foreach (MyCloudDataEntity e in Entities)
			{
				if (e.Id == entityId)
				{
					entityToDelete = e;
					break;
				}
			}

			if (entityToDelete != null)
			{
				Entities.Remove(entityToDelete);
			}

			// MarkAsDeleted runs whether or not a local entity matched the id.
			Entities.MarkAsDeleted(entityId);
		}

		public void SaveShare(string email, MyCloudDataTablePermissions permissions)
		{
			var share = new MyCloudDataTableShare(email, permissions);
			// Sent straight to the service with this table's id; nothing is stored on the table.
			MyCloudDataContext.Service.SaveShare(TableId, share);
		}

		public void RemoveShare(string email)
		{
			// Removal is saving the share with no permissions, which ToString writes as an empty
			// string.
			SaveShare(email, MyCloudDataTablePermissions.None);
		}

		public IEnumerable<MyCloudDataTableShare> GetShares()
		{
			// Asks the service on every call; the result is not cached.
			return MyCloudDataContext.Service.GetTableShares(TableId);
		}

		public static explicit operator MyCloudDataTable(TableModel source)
		{
			// A missing owner id becomes 0 and a missing ownership flag becomes true. A null
			// permissions string becomes None instead of reaching FromString.
			return new MyCloudDataTable
			(
				source.TableId,
				source.TableName,
				source.OwnerId.GetValueOrDefault(),
				source.IsOwner.GetValueOrDefault(true),
				source.Permissions == null ? MyCloudDataTablePermissions.None : MyCloudDataTablePermissions.FromString(source.Permissions)
			);
		}

		public static explicit operator TableModel(MyCloudDataTable source)
		{
			// Only the id and name are copied, so the owner and permission members stay null and
			// are omitted when the TableModel is serialized.
			return new TableModel()
			{
				TableId = source.TableId,
				TableName = source.TableName
			};
		}
	}
}
