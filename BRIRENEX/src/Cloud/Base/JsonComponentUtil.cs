/*
 * Static helpers that move data-contract objects to and from text. LoadFromJson and LoadFromXml
 * write the text into a CloudStringStream as UTF-8 and deserialize it with
 * DataContractJsonSerializer or DataContractSerializer. They then set Parent when the result is an
 * ICloudComponent and afterwards call Init when it is an ICloudInitSupport, so Init can already
 * walk the parent chain. GetJsonFrom serializes in the other direction.
 * GetDataContractMembersLists uses reflection to build a nested map of DataMember properties.
 */
using System;


using System.Linq;


using System.Runtime.Serialization;

using System.Runtime.Serialization.Json;




using System.Reflection;



namespace BRIRENEX.Cloud.Base

{
    public abstract class JsonComponentUtil

    {

        /// <summary>
        /// With the default parent of null, a loaded ICloudComponent still has its Parent assigned,
        /// to null.
        /// </summary>
        public static T LoadFromJson<T>(string json, object parent = null)

        {

            DataContractJsonSerializer serializer = new DataContractJsonSerializer(typeof(T));

            CloudStringStream memoryStream = new CloudStringStream();

            memoryStream.StringData = json;



            memoryStream.Position = 0;



            T loadFromJson = (T)serializer.ReadObject(memoryStream);



            ICloudComponent cloudComponent = loadFromJson as ICloudComponent;



            if (cloudComponent != null)

            {

                cloudComponent.Parent = parent;

            }



            ICloudInitSupport cloudInitComponent = loadFromJson as ICloudInitSupport;

            if (cloudInitComponent != null)

            {

                cloudInitComponent.Init();

            }



            return loadFromJson;



        }



        /// <summary>
        /// Same sequence as LoadFromJson, using the XML data-contract serializer.
        /// </summary>
        public static T LoadFromXml<T>(string xml, object parent = null)

        {

            DataContractSerializer serializer = new DataContractSerializer(typeof(T));

            CloudStringStream memoryStream = new CloudStringStream();

            memoryStream.StringData = xml;

            memoryStream.Position = 0;

            T loadFromJson = (T)serializer.ReadObject(memoryStream);



            if (loadFromJson is ICloudComponent)

            {

                ((ICloudComponent)loadFromJson).Parent = parent;

            }

            if (loadFromJson is ICloudInitSupport)

            {

                ((ICloudInitSupport)loadFromJson).Init();

            }



            return loadFromJson;



        }





        /// <summary>
        /// The serializer is built for the declared type T. With removeNullObject true, the
        /// default, the text goes through RemoveJsonNulls. StringData reads the whole buffer, so
        /// the stream position after WriteObject does not matter.
        /// </summary>
        public static string GetJsonFrom<T>(T anObject, bool removeNullObject = true) where T : class

        {

            DataContractJsonSerializer userSerializer = new DataContractJsonSerializer(typeof(T));



            CloudStringStream userStream = new CloudStringStream();

            userSerializer.WriteObject(userStream, anObject);



            if (!removeNullObject)



                return userStream.StringData;



            return userStream.StringData.RemoveJsonNulls();



        }



        /// <summary>
        /// Depth counting starts at zero, and level caps how many nested types are described. At
        /// level 1 only the top type's members are listed, and each nested complex member maps to
        /// null.
        /// </summary>
        public static DataContractList GetDataContractMembersLists(Type type, int level)

        {

            int currentLevel = 0;



            return GetDataContractMembersLists(type, level, ref currentLevel);



        }



        private static DataContractList GetDataContractMembersLists(Type type, int level, ref int currentLevel)

        {

            DataContractList membersNames = new DataContractList();





            // A type whose base class is generic is described by that base's first type argument
            // instead, without counting a level. A class deriving from List<Item>, for example,
            // yields Item's members.
            if (type.BaseType != null && type.BaseType.GetGenericArguments().Length > 0)

            {

                return GetDataContractMembersLists(type.BaseType.GetGenericArguments()[0], level, ref currentLevel);

            }



            // Entering a type counts one level. Past the limit the count is restored and null is
            // returned, so the caller stores null for that member.
            currentLevel++;

            if (currentLevel > level)

            {

                currentLevel--;

                return null;

            }



            // Collects public and non-public instance properties marked DataMember, keeping each
            // one's attribute array for the key name.
            var PropertyList = from property in type.GetProperties(BindingFlags.Public |

                BindingFlags.Instance | BindingFlags.NonPublic)

                               where Attribute.IsDefined(property, typeof(DataMemberAttribute))

                               select new

                               {

                                   Name = property.Name,

                                   PropertyType = property.PropertyType,

                                   Attributes = property.GetCustomAttributes(typeof(DataMemberAttribute), true)

                               };



            foreach (var item in PropertyList)

            {

                // A property whose type has a generic base class is described by that base's first
                // type argument, as in the type check above.
                if (item.PropertyType.BaseType != null && item.PropertyType.BaseType.GetGenericArguments().Length > 0)

                {

                    Type[] types = item.PropertyType.BaseType.GetGenericArguments();



                    // The member key is the DataMember Name; when that name is not set, the
                    // property name is used.
                    membersNames[((DataMemberAttribute[])item.Attributes)[0].Name ?? item.Name] = GetDataContractMembersLists(types[0], level, ref currentLevel);

                }

                else

                {



                    // Strings and primitives map to their type name, such as "Int32" or "String".
                    // Any other type, decimal and DateTime included, is described recursively,
                    // which gives an empty list for types without DataMember properties.
                    if (!item.PropertyType.IsPrimitive && item.PropertyType != typeof(string))

                        membersNames[((DataMemberAttribute[])item.Attributes)[0].Name ?? item.Name] = GetDataContractMembersLists(item.PropertyType, level, ref currentLevel);

                    else

                        membersNames[((DataMemberAttribute[])item.Attributes)[0].Name ?? item.Name] = item.PropertyType.Name;



                }



            }

            // Restores the count so sibling members are measured from the same depth.
            currentLevel--;

            return membersNames;



        }



    }

}
