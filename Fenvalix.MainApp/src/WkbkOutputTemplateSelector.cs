/*
 * Chooses which options template a WPF control shows for a workbook output item, based on the
 * record type the item carries. The selector's owner assigns the seven template properties, and
 * SelectTemplate hands back one of them; any property left unassigned makes the selector return
 * null for the cases that map to it.
 */
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;


namespace Fenvalix.MainApp
{
    public class WkbkOutputTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// Returned both for Document records and as the fallback, so leaving it unset gives null
        /// for all of those items.
        /// </summary>
        public DataTemplate InfoRecOptTemplate { get; set; }

        public DataTemplate SrcOptTemplate { get; set; }

        public DataTemplate ReposOptTemplate { get; set; }

        public DataTemplate SubjOptTemplate { get; set; }

        public DataTemplate ProjectOptTemplate { get; set; }

        public DataTemplate ObjectiveOptTemplate { get; set; }

        public DataTemplate TaskOptTemplate { get; set; }

        /// <summary>
        /// Picks the options template by the record type of a RecordOutputOptions item; null yields
        /// no template.
        /// </summary>
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // An unmatched item gets InfoRecOptTemplate, but a null item gets no template at all.
            if (item == null)
            {
                return null;
            }

            // Only an exact RecordOutputOptions type is matched, not subclasses.
            if (item.GetType() == typeof(RecordOutputOptions))
            {
                // The exact type check above means this cast cannot fail.
                switch (((RecordOutputOptions)item).BaseRecordType)
                {
                    case EEditorContext.Document:
                        {
                            return InfoRecOptTemplate;
                        }
                    case EEditorContext.Source:
                        {
                            return SrcOptTemplate;
                        }
                    case EEditorContext.Repository:
                        {
                            return ReposOptTemplate;
                        }
                    case EEditorContext.Subject:
                        {
                            return SubjOptTemplate;
                        }
                    case EEditorContext.Project:
                        {
                            return ProjectOptTemplate;
                        }
                    case EEditorContext.Objective:
                        {
                            return ObjectiveOptTemplate;
                        }
                    case EEditorContext.Task:
                        {
                            return TaskOptTemplate;
                        }
                    default:
                        // Breaking out instead of returning here sends any unlisted record type to
                        // the shared fallback return below.
                        break;
                }
            }
            // Any other item or unlisted record type falls back to the info record template.
            return InfoRecOptTemplate;
        }
    }
}
