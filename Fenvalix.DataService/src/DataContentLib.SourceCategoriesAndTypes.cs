/*
 * Loads, edits and persists three flat lookup tables (source categories, category forms and source
 * types) between data-access records and the view-model layer. Each table follows one flow: a Get
 * method reads every record, sorts it by its display text and wraps the copied models in a view
 * model. The matching Save method walks that view model's removed, added and modified items,
 * routing them to private delete, insert and update helpers. Every helper catches its own
 * exception, logs it and shows an exception dialog instead of rethrowing, so a batch save
 * continues past a failed row. Forms and types also offer a single-record Get that returns a blank
 * template when no code is given.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Linq;
using Dapper;
using System.Xml.XPath;
using SOURCECATEGORYLOOKUPDAO = Fenvalix.DataAccess.SOURCECATEGORYLOOKUP;
using SOURCECATEGORYFORMLOOKUPDAO = Fenvalix.DataAccess.SOURCECATEGORYFORMLOOKUP;
using SOURCETYPELOOKUPDAO = Fenvalix.DataAccess.SOURCETYPELOOKUP;
using SOURCECATEGORYLOOKUP = Fenvalix.Models.SOURCECATEGORYLOOKUP;
using SOURCECATEGORYFORMLOOKUP = Fenvalix.Models.SOURCECATEGORYFORMLOOKUP;
using SOURCETYPELOOKUP = Fenvalix.Models.SOURCETYPELOOKUP;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {

       

        #region Source Categories Data Access
        /// <summary>
        /// Writes a new category row and copies the identifier returned by the data layer back into
        /// the passed model, so the caller's object gains its database ID in place.
        /// </summary>
        private void InsertSourceCategory(SOURCECATEGORYLOOKUP model)
        {
            try
            {
                // UPDATEDDATE is stamped with the current time converted to UTC rather than taken
                // from the model.
                SOURCECATEGORYLOOKUPDAO data = new SOURCECATEGORYLOOKUPDAO
                {
                    CATEGORYCODE = model.CATEGORYCODE,
                    CATEGORY = model.CATEGORY,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                };
                var id = DataSvc.GetDataAccess().InsertRecord<SOURCECATEGORYLOOKUPDAO>(data);
                model.ID = id;
            }
            catch (Exception ex)
            {
                // Builds the dialog detail from the outer message plus, on a new line, the inner
                // exception's message when one exists and is non-empty; the update and delete
                // helpers show only the outer message.
                var exStr = ex.Message;
                if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                {
                    exStr += System.Environment.NewLine + ex.InnerException.Message;
                }
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The new category could not be added to the database.", "Contact Fenvalix support.", exStr);
            }
        }

        /// <summary>
        /// Chooses insert or update: an ID of zero or less means the row has never been stored;
        /// otherwise the row is written only when the view model reports changes, so an unchanged
        /// item costs no database call.
        /// </summary>
        private void SaveSourceCategory(SOURCECATEGORYLOOKUPVM category)
        {
            if (category.ID <= 0)
            {
                InsertSourceCategory(category.Model);
            }
            else if (category.IsChanged)
            {
                try
                {
                    // The update carries the existing ID so the data layer can target the stored
                    // row, and it refreshes UPDATEDDATE to the current UTC time.
                    SOURCECATEGORYLOOKUPDAO data = new SOURCECATEGORYLOOKUPDAO
                    {
                        ID = category.ID,
                        CATEGORYCODE = category.CATEGORYCODE,
                        CATEGORY = category.CATEGORY,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord<SOURCECATEGORYLOOKUPDAO>(data);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The source category is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }
        /// <summary>
        /// Rows are removed by category code, not by ID, so a removed item that was never inserted
        /// still sends a delete for its code.
        /// </summary>
        private void DeleteSourceCategory(long categoryCode)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteSourceCatLookupByCode(categoryCode);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The source category is missing from the database.", "Contact Fenvalix support.", ex.Message);
            }
        }
        /// <summary>
        /// Returns every stored category ordered alphabetically by CATEGORY, e.g. records "Water"
        /// and "Air" come back as "Air", "Water".
        /// </summary>
        public SourceCategoriesVM GetSourceCategories()
        {
            List<SOURCECATEGORYLOOKUP> catList = new List<SOURCECATEGORYLOOKUP>();
            var categories = DataSvc.GetDataAccess().GetAllRecords<SOURCECATEGORYLOOKUPDAO>().OrderBy(item => item.CATEGORY);
            // When nothing is returned, catList stays the empty list created above, so the view
            // model is always built around a non-null collection.
            if (categories != null && categories.Count() > 0)
            {
                // The record's ID is nullable here; a null ID becomes 0, which the save path later
                // treats as not yet inserted.
                catList = categories.Select(s => new SOURCECATEGORYLOOKUP
                {
                    ID = s.ID ?? 0,
                    CATEGORYCODE = s.CATEGORYCODE,
                    CATEGORY = s.CATEGORY,
                    UPDATEDDATE = s.UPDATEDDATE,
                }).ToList();
            }

            return new SourceCategoriesVM(new SourceCategories { Categories = catList });
        }
        /// <summary>
        /// Applies the collection's pending edits in a fixed order: deletions first, then
        /// additions, then modifications.
        /// </summary>
        public void SaveSourceCategories(SourceCategoriesVM sourceCategoriesModel)
        {
            if (sourceCategoriesModel.Categories.IsChanged)
            {
                // Deletion uses the code held on the underlying model rather than the view-model
                // properties.
                foreach (SOURCECATEGORYLOOKUPVM cat in sourceCategoriesModel.Categories.RemovedItems)
                {
                    DeleteSourceCategory(cat.Model.CATEGORYCODE);
                }
                // Added and modified items share the same save helper, which decides between
                // insert and update from each item's ID.
                foreach (SOURCECATEGORYLOOKUPVM cat in sourceCategoriesModel.Categories.AddedItems)
                {
                    SaveSourceCategory(cat);
                }
                foreach (SOURCECATEGORYLOOKUPVM cat in sourceCategoriesModel.Categories.ModifiedItems)
                {
                    SaveSourceCategory(cat);
                }
            }
            // Runs whether or not anything changed, and also after a helper has caught and
            // reported a failure, so the view model's change tracking is reset either way.
            sourceCategoriesModel.AcceptChanges();
        }
        #endregion

        #region Source Category Form Data Access
        /// <summary>
        /// Returns a form model for the given code; a code of zero or less yields a fresh template
        /// with ID 0, a newly generated code, an empty name and the current UTC time.
        /// </summary>
        public SOURCECATEGORYFORMLOOKUP GetSourceCategoryForm(long categoryFormCode)
        {
            var model = new SOURCECATEGORYFORMLOOKUP
            {
                ID = 0,
                CATEGORYFORMCODE = UniqueID.NewID(),
                CATEGORYFORM = "",
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };
            // Only positive codes trigger a lookup; the template built above is what a caller gets
            // for new entries.
            if (categoryFormCode > 0)
            {
                try
                {
                    // Any exception here, including one raised by reading ID from a null result,
                    // lands in the catch block below.
                    var data = DataSvc.GetDataAccess().GetSrcCatFormLookupByCode(categoryFormCode);
                    // A null stored ID is mapped to 0, matching how the list loader treats it.
                    model.ID = data.ID ?? 0;
                    model.CATEGORYFORMCODE = data.CATEGORYFORMCODE;
                    model.CATEGORYFORM = data.CATEGORYFORM;
                    model.UPDATEDDATE = data.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected source category type is missing from the database", "Contact Fenvalix support.", ex.Message);
                    // Setting the code to 0 lets the caller detect a failed lookup: the result
                    // keeps ID 0 and an empty name but no longer carries the generated code.
                    model.CATEGORYFORMCODE = 0;
                }
            }
            return model;
        }

        /// <summary>
        /// Mirrors the category insert: builds the record from the model's code and name, stamps
        /// UTC time and assigns the returned ID back onto the model.
        /// </summary>
        private void InsertSourceCategoryForm(SOURCECATEGORYFORMLOOKUP model)
        {
            try
            {
                SOURCECATEGORYFORMLOOKUPDAO data = new SOURCECATEGORYFORMLOOKUPDAO
                {
                    CATEGORYFORMCODE = model.CATEGORYFORMCODE,
                    CATEGORYFORM = model.CATEGORYFORM,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                };
                var id = DataSvc.GetDataAccess().InsertRecord<SOURCECATEGORYFORMLOOKUPDAO>(data);
                model.ID = id;
            }
            catch (Exception ex)
            {
                // Appends a non-empty inner exception message to the dialog detail, as the other
                // insert helpers do.
                var exStr = ex.Message;
                if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                {
                    exStr += System.Environment.NewLine + ex.InnerException.Message;
                }
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The new Source Category Type could not be added to the database.", "Contact Fenvalix support.", exStr);
            }
        }

        /// <summary>
        /// Insert when ID is zero or less; otherwise update only if the view model reports a
        /// change.
        /// </summary>
        private void SaveSourceCategoryForm(SOURCECATEGORYFORMLOOKUPVM categoryForm)
        {
            if (categoryForm.ID <= 0)
            {
                InsertSourceCategoryForm(categoryForm.Model);
            }
            else if (categoryForm.IsChanged)
            {
                try
                {
                    SOURCECATEGORYFORMLOOKUPDAO data = new SOURCECATEGORYFORMLOOKUPDAO
                    {
                        ID = categoryForm.ID,
                        CATEGORYFORMCODE = categoryForm.CATEGORYFORMCODE,
                        CATEGORYFORM = categoryForm.CATEGORYFORM,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord<SOURCECATEGORYFORMLOOKUPDAO>(data);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The Source Category Type record is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }
        /// <summary>
        /// Deletes by category form code, so the code taken from the model must identify the stored
        /// row.
        /// </summary>
        private void DeleteSourceCategoryForm(long categoryFormCode)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteSrcCatFormLookupbyCode(categoryFormCode);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The Source Category Type record is missing from the database.", "Contact Fenvalix support.", ex.Message);
            }
        }

        /// <summary>
        /// Loads all category forms sorted by CATEGORYFORM; an empty result yields an empty list
        /// rather than null.
        /// </summary>
        public SourceCategoryFormsVM GetSourceCategoryForms()
        {
            List<SOURCECATEGORYFORMLOOKUP> forms = new List<SOURCECATEGORYFORMLOOKUP>();
            var categoryForms = DataSvc.GetDataAccess().GetAllRecords<SOURCECATEGORYFORMLOOKUPDAO>().OrderBy(item => item.CATEGORYFORM);
            if (categoryForms != null && categoryForms.Count() > 0)
            {
                // Nullable IDs become 0 here, the same convention the single-record lookup uses.
                forms = categoryForms.Select(s => new SOURCECATEGORYFORMLOOKUP
                {
                    ID = s.ID ?? 0,
                    CATEGORYFORMCODE = s.CATEGORYFORMCODE,
                    CATEGORYFORM = s.CATEGORYFORM,
                    UPDATEDDATE = s.UPDATEDDATE
                }).ToList();
            }

            return new SourceCategoryFormsVM(new SourceCategoryForms { CategoryForms = forms });
        }
        /// <summary>
        /// Same sequence as the category save: removals by code, then additions, then
        /// modifications, with AcceptChanges called unconditionally afterwards.
        /// </summary>
        public void SaveSourceCategoryForms(SourceCategoryFormsVM sourceCategoryFormsModel)
        {
            if (sourceCategoryFormsModel.CategoryForms.IsChanged)
            {
                foreach (SOURCECATEGORYFORMLOOKUPVM cat in sourceCategoryFormsModel.CategoryForms.RemovedItems)
                {
                    DeleteSourceCategoryForm(cat.Model.CATEGORYFORMCODE);
                }
                foreach (SOURCECATEGORYFORMLOOKUPVM cat in sourceCategoryFormsModel.CategoryForms.AddedItems)
                {
                    SaveSourceCategoryForm(cat);
                }
                foreach (SOURCECATEGORYFORMLOOKUPVM cat in sourceCategoryFormsModel.CategoryForms.ModifiedItems)
                {
                    SaveSourceCategoryForm(cat);
                }
            }
            sourceCategoryFormsModel.AcceptChanges();
        }

        #endregion

        #region Source Types Data Access
        /// <summary>
        /// Works like the category form lookup: a code of zero or less returns a template with a
        /// new generated code, while a failed lookup returns code 0.
        /// </summary>
        public SOURCETYPELOOKUP GetSourceType(long sourceTypeCode)
        {
            var model = new SOURCETYPELOOKUP
            {
                ID = 0,
                SOURCETYPECODE = UniqueID.NewID(),
                SOURCETYPENAME = "",
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };
            if (sourceTypeCode > 0)
            {
                try
                {
                    // Any failure here, including a null result whose ID is read next, is handled
                    // by the catch block below.
                    var data = DataSvc.GetDataAccess().GetSourceTypeByCode(sourceTypeCode);
                    // Unlike the category and form records, the source type ID is copied directly
                    // without a null fallback.
                    model.ID = data.ID;
                    model.SOURCETYPECODE = data.SOURCETYPECODE;
                    model.SOURCETYPENAME = data.SOURCETYPENAME;
                    model.UPDATEDDATE = data.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Source type is missing from the database", "Contact Fenvalix support.", ex.Message);
                    // For example, asking for a positive code that raises an exception returns ID
                    // 0, code 0 and an empty name.
                    model.SOURCETYPECODE = 0;
                }
            }
            return model;
        }

        /// <summary>
        /// Inserts a source type from the model's code and name and writes the returned ID back
        /// onto the model.
        /// </summary>
        private void InsertSourceType(SOURCETYPELOOKUP model)
        {
            try
            {
                SOURCETYPELOOKUPDAO data = new SOURCETYPELOOKUPDAO
                {
                    SOURCETYPECODE = model.SOURCETYPECODE,
                    SOURCETYPENAME = model.SOURCETYPENAME,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                };
                var id = DataSvc.GetDataAccess().InsertRecord<SOURCETYPELOOKUPDAO>(data);
                model.ID = id;
            }
            catch (Exception ex)
            {
                // Adds the inner exception's message on a new line when present so the dialog
                // shows both levels.
                var exStr = ex.Message;
                if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                {
                    exStr += System.Environment.NewLine + ex.InnerException.Message;
                }
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The new Source Type could not be added to the database.", "Contact Fenvalix support.", exStr);
            }
        }

        /// <summary>
        /// An ID of zero or less sends the item to insert; a positive ID is updated only when
        /// IsChanged is set.
        /// </summary>
        private void SaveSourceType(SOURCETYPELOOKUPVM sourceType)
        {
            if (sourceType.ID <= 0)
            {
                InsertSourceType(sourceType.Model);
            }
            else if (sourceType.IsChanged)
            {
                try
                {
                    // The update keeps the stored ID and code but always overwrites UPDATEDDATE
                    // with the current UTC time.
                    SOURCETYPELOOKUPDAO data = new SOURCETYPELOOKUPDAO
                    {
                        ID = sourceType.ID,
                        SOURCETYPECODE = sourceType.SOURCETYPECODE,
                        SOURCETYPENAME = sourceType.SOURCETYPENAME,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord<SOURCETYPELOOKUPDAO>(data);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The Source Type record is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }
        /// <summary>
        /// Removes the source type row matching the given code; errors are logged and shown, not
        /// rethrown.
        /// </summary>
        private void DeleteSourceType(long sourceTypeCode)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteSourceTypeByCode(sourceTypeCode);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The Source Type record is missing from the database.", "Contact Fenvalix support.", ex.Message);
            }
        }

        /// <summary>
        /// Loads every source type ordered by SOURCETYPENAME and wraps the copied models in a new
        /// view model.
        /// </summary>
        public SourceTypesModelVM GetSourceTypes()
        {
            List<SOURCETYPELOOKUP> types = new List<SOURCETYPELOOKUP>();
            var sourceTypes = DataSvc.GetDataAccess().GetAllRecords<SOURCETYPELOOKUPDAO>().OrderBy(item => item.SOURCETYPENAME);
            if (sourceTypes != null && sourceTypes.Count() > 0)
            {
                types = sourceTypes.Select(s => new SOURCETYPELOOKUP
                {
                    ID = s.ID,
                    SOURCETYPECODE = s.SOURCETYPECODE,
                    SOURCETYPENAME = s.SOURCETYPENAME,
                    UPDATEDDATE = s.UPDATEDDATE
                }).ToList();
            }

            return new SourceTypesModelVM(new SourceTypesModel { SourceTypes = types });
        }
        /// <summary>
        /// Persists pending source type edits in the same delete, add, modify order as the other
        /// two tables, then clears change tracking.
        /// </summary>
        public void SaveSourceTypes(SourceTypesModelVM sourceTypesModel)
        {
            if (sourceTypesModel.SourceTypes.IsChanged)
            {
                // The loop variable name is reused from the category code; each item here is a
                // source type view model.
                foreach (SOURCETYPELOOKUPVM cat in sourceTypesModel.SourceTypes.RemovedItems)
                {
                    DeleteSourceType(cat.Model.SOURCETYPECODE);
                }
                foreach (SOURCETYPELOOKUPVM cat in sourceTypesModel.SourceTypes.AddedItems)
                {
                    SaveSourceType(cat);
                }
                foreach (SOURCETYPELOOKUPVM cat in sourceTypesModel.SourceTypes.ModifiedItems)
                {
                    SaveSourceType(cat);
                }
            }
            // Called even when the collection reports no changes, so the view model always ends up
            // in an accepted state.
            sourceTypesModel.AcceptChanges();
        }

        #endregion

    }
}
