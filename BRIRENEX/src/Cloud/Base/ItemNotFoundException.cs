/*
 * Thrown by the collection's referer indexer, with the missing referer as its message.
 */
namespace BRIRENEX.Cloud.Base

{
    public class ItemNotFoundException : ExceptionBase

    {



        public ItemNotFoundException(string message)

            : base(message)

        {

        }



    }



}
