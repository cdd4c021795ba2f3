using System.Collections.Generic;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Converts objects from using array of T to List of T
    /// </summary>
    /// <typeparam name="T">Data type to be converted</typeparam>
    class ArrayConverter<T>
    {
        /// <summary>
        /// Casts object from array to List
        /// </summary>
        /// <param name="ar">array of T</param>
        /// <returns>List of T</returns>
        internal List<T> ToGenericList(T[] ar)
        {
            //initialize the list to return
            List<T> newList = new List<T>();
            //null check
            if (ar == null) return null;
            //loop through array memebrs
            foreach (T s in ar)
            {
                //add object to list
                newList.Add(s);
            }
            //send it back
            return newList;
        }
    }
}
