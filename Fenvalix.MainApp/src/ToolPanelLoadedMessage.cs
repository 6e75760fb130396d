/*
 * Exposes a public Predicate of Object as a field rather than a property. It is null until
 * assigned.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using System;

    public class ToolPanelLoadedMessage
    {
        public Predicate<Object> FilterMethod;
    }
}
