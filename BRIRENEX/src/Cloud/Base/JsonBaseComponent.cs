/*
 * Empty generic base marked Serializable and DataContract; T must itself derive from
 * JsonBaseComponent<T>, the self-typed pattern.
 */
using System;




using System.Runtime.Serialization;


using System.Runtime.Serialization.Json;






namespace BRIRENEX.Cloud.Base

{
    [Serializable]

    [DataContract]

    public abstract class JsonBaseComponent<T> where T : JsonBaseComponent<T>

    {

        protected JsonBaseComponent()

        {

        }

    }

}
