using System;

namespace U2.Data.Client.U2Json
{
    public class U2Json
    {
        /// <summary>
        ///  Use U2Json serializer for serializeing  .Net object to Json output string.
        /// </summary>
        /// <param name="pObject">object.</param>
        /// <returns> Json string.</returns>
        public static string U2JsonSerializer(object pObject)
        {
            return U2JsonSerializeInternal(pObject);
        }

        /// <summary>
        /// Perform serializeing of .Net object to a Json string.
        /// </summary>
        /// <param name="pObject"> object.</param>
        /// <returns> json string. </returns>
        private static string U2JsonSerializeInternal(object pObject)
        {
            // Failures are rethrown below, so this empty initial value is never returned.
            string serializedJsonStr = "";
            try
            {
                // A new serializer is created per call, so calls share no state; its default
                // length and recursion limits apply, and exceeding them throws.
                System.Web.Script.Serialization.JavaScriptSerializer convObject =
                new System.Web.Script.Serialization.JavaScriptSerializer();
                // A null argument serializes to the JSON literal null rather than failing.
                serializedJsonStr = convObject.Serialize(pObject);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return serializedJsonStr;

        }
    }
}
