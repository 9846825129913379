/*
 * Reads a symbol file in which each line holds a hexadecimal address and a name separated by a
 * space, and sorts every entry by its name prefix into the static dictionaries of CEtsApp. Those
 * dictionaries must already exist, so CEtsApp.InitGlobalVariables has to run before a file is
 * read. The prefix tests are independent, so one name can match several of them: a name starting
 * with ETS_CO_, ETS_TYP_ or ETS_PV_ also matches ETS_, and "ETS_parameter" is stored both as a
 * segment and as the variable "parameter". Communication objects and their flags arrive on
 * separate lines and are merged by name.
 */
using System.Linq;
using Microsoft.VisualBasic.FileIO;
using ToolKit;

namespace altenix
{
    /// <summary>
    /// class to handle to read and evalueate the symbol-file
    /// </summary>
    public class CSymbolFile
    {
        /// <summary>
        /// read and prepare the symbol-file
        /// </summary>
        public void ReadSymbolFile(string filename)
        {
            using (TextFieldParser parser = new TextFieldParser(filename))
            {
                // Each line must give exactly two fields: the address first, then the symbol name.
                parser.Delimiters = new string[] { " " };
                Globals.logger.Trace("-----------------------------------------");
                Globals.logger.Trace("reading symbol file {0}", filename);
                while (!parser.EndOfData)
                {
                    // Read in one line, fields are delimited by the string " ".
                    string[] currentRow = parser.ReadFields();
                    if (currentRow.Count() != 2)
                    {
                        // After ReadFields, LineNumber already points at the next line, so
                        // subtracting one reports the line that failed.
                        throw new MalformedLineException(string.Format("Syntaxerror in \n{0} \nin Line {1}",filename, parser.LineNumber-1), parser.LineNumber);
                    }

                    string varname = currentRow[1].Trim();
                    if (varname == "ETS_parameter")
                    {
                        Globals.logger.Trace("add segment: {0}", varname);
                        // The address is read as hexadecimal, so "1A00" is stored as 6656; Add
                        // throws if the segment name appears a second time.
                        CEtsApp.segments.Add(varname, System.Convert.ToUInt32(currentRow[0], 16));
                    }

                    string prefix = "ETS_";
                    if (varname.Left(prefix.Length) == prefix)
                        EvaluateETSVariable(varname.Substring(prefix.Length), currentRow[0]);

                    prefix = "PAR_";
                    if (varname.Left(prefix.Length) == prefix)
                        EvaluateParameterName(varname.Substring(prefix.Length), currentRow[0]);

                    prefix = "ETS_TYP_";
                    if (varname.Left(prefix.Length) == prefix)
                        EvaluateTypeName(varname.Substring(prefix.Length));

                    prefix = "ETS_CO_";
                    if (varname.Left(prefix.Length) == prefix)
                        EvaluateEtsCommObjects(varname.Substring(prefix.Length), currentRow[0]);

                    prefix = "ETS_COF_";
                    if (varname.Left(prefix.Length) == prefix)
                        EvaluateEtsCommObjectFlags(varname.Substring(prefix.Length), currentRow[0]);

                    prefix = "ETS_PV_";
                    if (varname.Left(prefix.Length) == prefix)
                        EvaluateVirtualParameter(varname.Substring(prefix.Length));
                }
            }
        }

        /// <summary>
        /// treat the virtual parameter in symbol-file 
        /// </summary>
        /// <param name="paramString"></param>
        private void EvaluateVirtualParameter(string paramString)
        {
            string[] splitter = new string[] { "__" };
            // After the prefix is removed, "u8__speed" splits into ["u8", "speed"]; index 1 is the
            // parameter name and index 0 is handed to InitVirtualParameter. A name without "__"
            // has no index 1 and throws.
            string[] subStrings = paramString.Split(splitter,System.StringSplitOptions.None);
            // The ContainsKey check skips a virtual parameter whose name is already registered, so
            // it adds nothing and does not throw.
            if (!CEtsApp.parameters.ContainsKey(subStrings[1]))
            {
                CParaType virtualPara = new CParaType();
                virtualPara.InitVirtualParameter(subStrings[1], subStrings[0]);
                CEtsApp.parameters.Add(subStrings[1], virtualPara);
            }
        }

        /// <summary>
        /// treat the parameter-type in symbol-file 
        /// </summary>
        /// <param name="typeString"></param>
        private void EvaluateTypeName(string typeString)
        {
            // The result is only logged and is not stored here; its TypeName is read, so a null
            // result would throw.
            CParameterType type = CParameterType.CheckForDefaultDataTypes(typeString, false);
            Globals.logger.Trace("parameter type found {0}", type.TypeName);
        }

        /// <summary>
        /// treat the parameter in symbol-file 
        /// </summary>
        /// <param name="parapart"></param>
        /// <param name="adr"></param>
        private void EvaluateParameterName(string parapart, string adr)
        {
            CParaType param = new CParaType(parapart,adr);

            CParameterType defaultParamType = CParameterType.CheckForDefaultDataTypes(parapart, true);
            if (defaultParamType != null)
            {
                param.TypeName = defaultParamType.TypeName;
            }
            else
            {
                // If no default type matches, the type name is the text before the first
                // underscore, so "Mode_heat" gets TypeName "Mode", and a name without an
                // underscore keeps the whole name.
                string[] subStrings = parapart.Split('_');
                param.TypeName = subStrings[0];
                if (!CEtsApp.parameterTypes.ContainsKey(param.TypeName))
                    Globals.logger.Trace("unknown type: {0} {1}", parapart, param.TypeName);
            }
            Globals.logger.Trace("parameter found: {0} of type {1}", param.Name, param.TypeName);
            // Dictionary.Add throws on a duplicate key, so a parameter name that is already
            // present stops the read.
            CEtsApp.parameters.Add(param.Name, param);
        }


        /// <summary>
        /// treat the global-variable in symbol-file 
        /// </summary>
        /// <param name="parapart"></param>
        /// <param name="adr"></param>
        private void EvaluateETSVariable(string parapart, string adr)
        {
            CEtsVariables var = new CEtsVariables(parapart, adr);
            Globals.logger.Trace("ETS variable found: {0}", parapart);
            // Add also throws here for a repeated variable name.
            CEtsApp.EtsVariables.Add(var.Name, var);
        }


        /// <summary>
        /// treat the observed comm-objects in symbol-file 
        /// </summary>
        /// <param name="objNameStr"></param>
        /// <param name="value"></param>
        private void EvaluateEtsCommObjects(string objNameStr, string value)
        {
            string[] splitter = new string[] { "__" };
            // "1BIT__vwkremot__1" splits into ["1BIT", "vwkremot", "1"]; the middle part is the
            // key and the first part becomes the DPT.
            string[] subStrings = objNameStr.Split(splitter,System.StringSplitOptions.None);

            //ETS_CO_1BIT__vwkremot__1
            string objName = subStrings[1];
            CCommObject co;
            // Get-or-create lets a flag line come before or after its object line, and both then
            // fill the same entry.
            if (!CEtsApp.EtsCommObjects.ContainsKey(objName))
            {
                co = new CCommObject();
                co.Name = objName;
                CEtsApp.EtsCommObjects.Add(co.Name, co);
            }
            else
            {
                co = CEtsApp.EtsCommObjects[objName];
            }
           
            // The address column is used as the object number, read as hexadecimal; a value above
            // FFFF overflows UInt16 and throws.
            co.Number = System.Convert.ToUInt16(value, 16);
            co.DPT = subStrings[0];
            Globals.logger.Trace<string,ushort,string >("communication object found: {1} - {0}, {2}", co.Name, co.Number, co.DPT);
        }

        /// <summary>
        /// treat the flag of the observed comm-objects in symbol-file 
        /// </summary>
        /// <param name="objName"></param>
        /// <param name="value"></param>
        private void EvaluateEtsCommObjectFlags(string objName, string value)
        {
            CCommObject co;
            // Here the whole remaining name is the key without a "__" split, so flags join an
            // object only if this name equals the middle part of the ETS_CO_ name.
            if (!CEtsApp.EtsCommObjects.ContainsKey(objName))
            {
                co = new CCommObject();
                co.Name = objName;
                CEtsApp.EtsCommObjects.Add(co.Name, co);
            }
            else
            {
                co = CEtsApp.EtsCommObjects[objName];
            }

            // The value packs two bytes: for "0213" the low byte 0x13 (19) becomes the flags and
            // the high byte 0x02 becomes the size.
            co.ObjectFlags = (ushort)((System.Convert.ToUInt16(value, 16)) & 0x00FF);
            co.ObjectSize = (ushort)(((System.Convert.ToUInt16(value, 16)) & 0xFF00)>>8);
            
        }
    }
}
