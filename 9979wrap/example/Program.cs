/*
 * Turns hex text into meter frames and pushes each one, in input order, through a single
 * DataPrase. The handler attached before any input prints every record as it is decoded. Once the
 * input is used up, the accumulated logger tree is walked depth first. Print lists a record's
 * public fields by reflection.
 */
using _9979wrap;
using meterwrap;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace example
{
    /// <summary>
    /// Feeds meter frames given as hex (one frame per argument or per line of standard input)
    /// through DataPrase.Enqueue and prints each record that praseEvent raises, then the logger
    /// tree when logger frames were fed.
    /// </summary>
    class Program
    {
        static void Main(string[] args)
        {
            DataPrase dataPrase = new DataPrase();
            // Attached before the first Enqueue so that no record decoded from the input is
            // missed.
            dataPrase.praseEvent += data => Print(data, "");

            // Standard input is read lazily, line by line, until end of input.
            IEnumerable<string> frames = args.Length > 0 ? args : ReadLines();
            foreach (string frame in frames)
            {
                // Every non-hex character is dropped, so "A0 80" and "A0:80" give the same bytes.
                string hex = new string(frame.Where(Uri.IsHexDigit).ToArray());
                // An odd digit count loses the last digit: five digits give two bytes.
                byte[] bytes = new byte[hex.Length / 2];
                for (int i = 0; i < bytes.Length; i++)
                {
                    bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
                }
                dataPrase.Enqueue(bytes);
            }

            foreach (DataHead head in dataPrase.DataLogerData)
            {
                Print(head, "");
                // Heads without a logger head print only their own fields.
                if (head.dataLogerHead != null)
                {
                    Print(head.dataLogerHead, "  ");
                    foreach (meterwrap.DataLogerData packet in head.dataLogerHead.dataLogerDatas)
                    {
                        Print(packet, "    ");
                        foreach (SubData point in packet.Datas)
                        {
                            Console.WriteLine("      value={0} time={1}", point.value, point.time);
                        }
                    }
                }
            }
        }

        static IEnumerable<string> ReadLines()
        {
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                yield return line;
            }
        }

        static void Print(DataBase data, string indent)
        {
            Console.WriteLine("{0}{1} (Type {2})", indent, data.GetType().Name, data.Type);
            foreach (FieldInfo field in data.GetType().GetFields())
            {
                object value = field.GetValue(data);
                // Type is already in the header line, and lists and nested records are printed by
                // the tree walk in Main, so they are skipped here.
                if (field.Name != "Type" && !(value is System.Collections.IList) && !(value is DataBase))
                {
                    Console.WriteLine("{0}  {1} = {2}", indent, field.Name, value);
                }
            }
        }
    }
}
