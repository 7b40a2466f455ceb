using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;

namespace Multimeter
{
    /// <summary>
    /// Turns a list of models into a DataTable for the csv, txt and xlsx exports.
    /// </summary>
    public class ModelHandler<T>
    {
        /// <summary>
        /// One column per public instance property of T, named after it, in declaration order
        /// (Cut_ListData gives No, Flag, Value, Unit, Time), and one row per model. Null values
        /// become DBNull, which the exports write as empty text. The columns are there even for
        /// an empty list.
        /// </summary>
        public DataTable FillDataTable(List<T> modelList)
        {
            DataTable dt = new DataTable(typeof(T).Name);
            PropertyInfo[] props = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance);
            foreach (PropertyInfo p in props)
            {
                dt.Columns.Add(p.Name, Nullable.GetUnderlyingType(p.PropertyType) ?? p.PropertyType);
            }
            foreach (T model in modelList)
            {
                DataRow row = dt.NewRow();
                foreach (PropertyInfo p in props)
                {
                    row[p.Name] = p.GetValue(model, null) ?? DBNull.Value;
                }
                dt.Rows.Add(row);
            }
            return dt;
        }
    }
}
