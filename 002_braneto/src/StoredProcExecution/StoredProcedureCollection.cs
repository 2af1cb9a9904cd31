using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
namespace braneto.StoredProcExecution
{
    /// <summary>
    /// Procedures run in insertion order, since the executors enumerate this list from the start.
    /// </summary>
    public class StoredProcedureCollection : CollectionBase
    {
        public void add(StoredProcedure value)
        {
            List.Add(value);
        }

        public void Remove(int index)
        {
            // An index outside 0..Count-1 is ignored with a console message rather than throwing.
            if (index > Count - 1 || index < 0)
                Console.WriteLine("No data to remove");
            else
                List.RemoveAt(index);
        }

        public StoredProcedure Item(int Index)
        {
            // The appropriate item is retrieved from the List object and
            // explicitly cast to the StoredProcedure type, then returned to the 
            // caller.
            return (StoredProcedure)List[Index];
        }
    }
}
