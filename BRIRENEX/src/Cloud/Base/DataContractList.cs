/*
 * Maps member names to either a type-name string or a nested DataContractList, which may be null.
 */
using System.Collections.Generic;





namespace BRIRENEX.Cloud.Base

{
    public class DataContractList : Dictionary<string, object>

    {

    }

}
