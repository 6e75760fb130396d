/*
 * Picks the editor template for a grid cell from its column's settings, and falls back to the base
 * selector whenever no template applies. Only cells in existing rows of ClzDXColumn columns are
 * handled. The control type decides the editor family, and for rating columns the bound field name
 * picks one of four star templates. A template property left unset also leads to the fallback,
 * because a null choice is never returned.
 */
using Fenvalix.Common;
using DevExpress.Xpf.Grid;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public class EditorTemplateSelector : DataTemplateSelector
    {
        public DataTemplate AutoCompleteEditorTemplate { get; set; }
        public DataTemplate AutoCompleteCSEditorTemplate { get; set; }
        public DataTemplate TextEditorTemplate { get; set; }
        public DataTemplate ComboboxEditorTemplate { get; set; }
        public DataTemplate BooleanEditorTemplate { get; set; }
        public DataTemplate MemoEditorTemplate { get; set; }
        public DataTemplate DateEditorTemplate { get; set; }
        public DataTemplate ImageEditorTemplate { get; set; }
        public DataTemplate RatingStarsTemplate { get; set; }
        public DataTemplate PRatingStarsTemplate { get; set; }
        public DataTemplate URatingStarsTemplate { get; set; }
        public DataTemplate CRatingStarsTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // This is a direct cast, so an item that is not GridCellData throws here instead of
            // reaching the null check below.
            var cellData = (GridCellData)item;
            var element = container as FrameworkElement;

            if (cellData != null && element != null && cellData.RowData.Row != null && cellData.Column as ClzDXColumn is ClzDXColumn ctrl)
            {
                DataTemplate template = null;
                var isConstrained = ((ClzDXColumn)cellData.Column).Constrained;
                var isHist = ((ClzDXColumn)cellData.Column).History;
                var isAutoFill = ((ClzDXColumn)cellData.Column).AutoFill;

                switch (((ClzDXColumn)cellData.Column).CtrlType)
                {
                    case EInfoControlType.Text:
                        template = isAutoFill ? AutoCompleteEditorTemplate : TextEditorTemplate;
                        break;
                    case EInfoControlType.Combobox:
                        // Example: Constrained false, AutoFill false and History true give the
                        // auto-complete editor. Constrained true gives the combobox whatever the
                        // other two flags say.
                        template = (isConstrained || (!isAutoFill && !isHist)) ? ComboboxEditorTemplate : AutoCompleteEditorTemplate;
                        break;
                    case EInfoControlType.Checkbox:
                        template = BooleanEditorTemplate;
                        break;
                    case EInfoControlType.Memo:
                    case EInfoControlType.Notepad:
                        template = MemoEditorTemplate;
                        break;
                    case EInfoControlType.DateEditor:
                        template = DateEditorTemplate;
                        break;
                    case EInfoControlType.RatingStars:
                        // Field names are matched exactly, including the RowData.Row. prefix. Any
                        // other rating field gets the general RatingStarsTemplate.
                        switch (((ClzDXColumn)cellData.Column).FieldName)
                        {
                            case "RowData.Row.USERRATING":
                                template = URatingStarsTemplate;
                                break;
                            case "RowData.Row.PRIORITYRATING":
                            case "RowData.Row.ItemInfoRating":
                                template = PRatingStarsTemplate;
                                break;
                            case "RowData.Row.CONFRATING":
                            case "RowData.Row.INFORATING":
                                template = CRatingStarsTemplate;
                                break;
                            default:
                                template = RatingStarsTemplate;
                                break;
                        }
                        break;
                    case EInfoControlType.Image:
                        template = ImageEditorTemplate;
                        break;
                    // Numeric leaves the template null, so the base selector decides.
                    case EInfoControlType.Numeric:
                        break;
                }

                if (template != null)
                {
                    return template;
                }
            }

            return base.SelectTemplate(item, container);
        }
    }
}
