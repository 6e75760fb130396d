/*
 * Wraps one FormFieldModel and nothing else. It is null until the sender assigns it.
 */
using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    public class FormFieldChangedMessage
    {
        public FormFieldModel FormFieldModel { get; set; }
    }
}
