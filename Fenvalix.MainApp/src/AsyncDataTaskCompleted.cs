/*
 * An empty internal type that carries no data, so only its type is meaningful.
 */
namespace Fenvalix.MainApp
{
    class AsyncDataTaskCompleted
    {
    }
}
