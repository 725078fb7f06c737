using System;
using System.Collections.Generic;
using System.Text;
using Microsoft.Win32;


namespace DeviceDynamicRegistrationLib
{
    public class DDRLib
    {
       private string _registrationCode = null;

       public string RegistrationCode
          { get { return _registrationCode; } }

        public static string GetCDUI()
        {
            // OpenSubKey returns null if the key is absent; that case, a missing value, or a value
            // shorter than 72 bytes all throw inside the try and are swallowed, leaving the
            // default text as the returned ID.
            RegistryKey ownerKey = Registry.CurrentUser.OpenSubKey(@"ControlPanel\Owner", false);
            string devid = "ERROR, C/DUI NOT SET";

            try
            {
                byte[] owner = (byte[])ownerKey.GetValue("Owner");
                // 72 bytes of UTF-16 give the first 36 characters of the stored owner value;
                // trailing NUL padding is trimmed below.
                string regInfo = Encoding.Unicode.GetString(owner, 0, 72);
                devid = regInfo.TrimEnd(new char[] { '\0' });
            }
            catch
            {
            }

            return devid;
        }

        /// <summary>
        /// Constructor.  To be used if CDUI specified by the customer and not the device itself.
        /// </summary>
        /// <param name="rpnString">The RPN string to be evaluated.</param>
        /// <param name="customerDeviceUniqueID">The device ID to use for calculation</param>
        public DDRLib(string rpnString, string customerDeviceUniqueID)
        {
            // The ID is shortened first so the RPN program runs once per character over at most 10
            // characters.
            string actualCDUI = fixCDUI(customerDeviceUniqueID);
                
            int regCode = evaluate(rpnString, actualCDUI);
            _registrationCode = fixRegCode(regCode);
        }

        /// <summary>
        /// Constructor.  To be used if CDUI are determined here.
        /// </summary>
        /// <param name="rpnString">The RPN string to be evaluated.</param>
        public DDRLib(string rpnString)
        {
            // Same pipeline as the other constructor, but the ID is read from the device's
            // registry owner value. If that read fails, the fallback text is what gets hashed.
            string actualCDUI = fixCDUI(GetCDUI());

            int regCode = evaluate(rpnString, actualCDUI);
            _registrationCode = fixRegCode(regCode);
        }

        /// <summary>
        /// Shortens IDs longer than 10 characters to their first five plus last five characters,
        /// e.g. "ABCDEFGHIJKL" becomes "ABCDEHIJKL"; IDs of 10 characters or fewer are returned
        /// unchanged. The argument must be non-null, since Length is read before evaluate's null
        /// check runs.
        /// </summary>
        private string fixCDUI(string customerDeviceUniqueID)
        {
            if (customerDeviceUniqueID.Length > 10)  // modify if too long
            {
                return customerDeviceUniqueID.Substring(0, 5) + customerDeviceUniqueID.Substring(customerDeviceUniqueID.Length - 5);
            }
            return customerDeviceUniqueID;
        }

        /// <summary>
        /// constructs a result value (not neccessarily 5 digits long) to a five-digit string
        /// </summary>
        /// <param name="regCode">result value (not neccessarily 5 digits long</param>
        /// <returns>5 character string representing 16bit unsigned integer</returns>
        private string fixRegCode(int regCode)
        {
            // The cast to UInt16 keeps only the low 16 bits, so any int maps into 0..65535, which
            // is at most five digits. For example, 70000 becomes 4464 and is returned as "04464",
            // and -1 becomes 65535.
            return ((UInt16)regCode).ToString().PadLeft(5, '0');
        }



        /// <summary>
        /// Evaluates the Reverse Polish Notation "program", over the given string (customerDeviceUniqueIdentifier)
        /// </summary>
        /// <param name="rpnExpression">The RPN string to be evaluated.</param>
        /// <param name="customerDeviceUniqueIdentifier">The device ID to use for calculation</param>
        /// <returns>the value resulted from the computation</returns>
        private int evaluate(string rpnExpression, string customerDeviceUniqueIdentifier)
        {
            if (rpnExpression == null)
                throw new ArgumentNullException("rpnExpression", "specify a non-null value");
            if (customerDeviceUniqueIdentifier == null)
                throw new ArgumentNullException("customerDeviceUniqueIdentifier", "specify a non-null value");

            // key carries each step's result into the next step and starts at 0. An empty ID
            // therefore skips the loop and yields 0, which becomes "00000".
            int key = 0;
            int character = 0;

            for (int i = 0; i < customerDeviceUniqueIdentifier.Length; i++)
            {
                character = Convert.ToInt32(customerDeviceUniqueIdentifier[i]);
                // Each variable is substituted textually before parsing. The inserted values
                // contain only digits and a possible minus sign, so later replacements cannot
                // alter them. For example, "key 31 * c +" over "AB" evaluates "0 31 * 65 +" to 65,
                // then "65 31 * 66 +" to 2081.
                string program = rpnExpression.Replace("i", i.ToString());
                program = program.Replace("key", key.ToString());
                program = program.Replace("c", character.ToString());
                key = evaluateRPN(program);
            }
            return key;
        }


        /// <summary>
        /// Evaluates the Reverse Polish Notation program (over variables i, c and key, already replaced)
        /// </summary>
        /// <param name="rpnString">the Reverse Polish program, already processed with values replaced in.</param>
        /// <returns>the computed result, an integer.</returns>
        private int evaluateRPN(string rpnString)
        {
            return new RPNExpression(rpnString).Evaluate();
        }

  
    }



    /// <summary>
    /// Marks whether a parsed atom is pushed as a number or applied as an operator by
    /// RPNExpression.Evaluate.
    /// </summary>
    enum RPNValueType
    {
        OPERAND,
        OPERATION
    }

    struct RPNValue
    {
        public string val;
        public RPNValueType type;

        public RPNValue(string val, RPNValueType type)
        {
            this.val = val;
            this.type = type;
        }

        public override string ToString()
        {
            return val + " (" + type.ToString() + ") ";
        }
    }

    sealed class RPNExpression
    {
        /// <summary>
        /// Public so RPNEnumerator can index the parsed atoms directly.
        /// </summary>
        public RPNValue[] _atoms;
        private char[] splitter = new char[] { ' ' };

        /// <summary>Constructor.  Gets the list of atoms (operands and operations) from the specified (RPN program valid) expression</summary>
        public RPNExpression(string rpnExpression)
        {
            // Splitting on single spaces means doubled spaces produce empty strings. getAtoms
            // drops these along with any token that is neither a number nor a known operator.
            string[] sAtoms = rpnExpression.Split(splitter);

            _atoms = getAtoms(sAtoms);
        }


        private static bool IsOperation(string atom)
        {
                return (atom == "-" ||
                        atom == "+" ||
                        atom == "*" ||
                        atom == "/" ||
                        atom == "%" ||
                        atom == "<<" ||
                        atom == ">>" ||
                        atom == "~" ||
                        atom == "&" ||
                        atom == "|" ||
                        atom == "&&" ||
                        atom == "||" ||
                        atom == "!" ||
                        atom == "==" ||
                        atom == ">=" ||
                        atom == ">" ||
                        atom == "<=" ||
                        atom == "<" ||
                        atom == "!=" || atom == "^");
        }

        private static bool IsOperand(string atom)
        {
            bool ok = false;

            // A token counts as an operand only if Int32.Parse succeeds with the current culture,
            // so out-of-range or non-numeric tokens are rejected here.
            try { if (Int32.Parse(atom) == Int32.Parse(atom)) ok = true; } catch { }

            return ok;
        }


        /// <summary>evaluates the RPN program, resulting in an integer.</summary>
        public int Evaluate()
        {
            // Binary operators pop the right-hand operand first, so "7 2 -" computes 7 - 2 = 5.
            // Comparisons and logical operators push 1 for true and 0 for false. Arithmetic uses
            // default unchecked int overflow. Division or remainder by zero throws
            // DivideByZeroException, and too few operands make Stack.Pop throw
            // InvalidOperationException.
            Stack<int> operands = new Stack<int>();
            int operand1;
            int operand2;

            foreach (RPNValue atom in _atoms)
            {
                if (atom.type == RPNValueType.OPERAND)
                {
                    // en-US is passed so operand parsing does not follow the machine's culture
                    // settings.
                    operands.Push(Int32.Parse(atom.val, new System.Globalization.CultureInfo("en-US")));
                }
                else
                {
                    switch (atom.val)
                    {
                        case "+":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 + operand2);
                            break;
                        case "-":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 - operand2);
                            break;
                        case "*":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 * operand2);
                            break;
                        case "/":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 / operand2);
                            break;
                        case "==":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(operand1 == operand2));
                            break;
                        case "<>":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(operand1 != operand2));
                            break;
                        case "!=":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(operand1 != operand2));
                            break;

                        case ">=":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(operand1 >= operand2));
                            break;
                        case ">":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(operand1 > operand2));
                            break;
                        case "<=":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(operand1 <= operand2));
                            break;
                        case "<":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(operand1 < operand2));
                            break;
                        case "%":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 % operand2);
                            break;
                        case "&":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 & operand2);
                            break;
                        case "|":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 | operand2);
                            break;
                        case "^":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 ^ operand2);
                            break;
                        case "&&":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(intToBool(operand1) && intToBool(operand2)));
                            break;
                        case "||":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(boolToInt(intToBool(operand1) || intToBool(operand2)));
                            break;
                        case "<<":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 << operand2);
                            break;
                        case ">>":
                            operand2 = operands.Pop();
                            operand1 = operands.Pop();
                            operands.Push(operand1 >> operand2);
                            break;
                        // Unary operators pop a single value: "~" gives the bitwise complement and
                        // "!" maps 0 to 1 and any nonzero value to 0.
                        case "~":
                            operand2 = operands.Pop();
                            operands.Push(~operand2);
                            break;
                        case "!":
                            operand2 = operands.Pop();
                            operands.Push(boolToInt(!intToBool(operand2)));
                            break;
                    }
                }

            }
            // Only the top of the stack is returned; any extra values left below it are ignored.
            // An empty program makes this Pop throw.
            return operands.Pop();
        }

        /// <summary>Returns an enumerator over the atoms of this RPNExpression.</summary>
        public RPNEnumerator GetEnumerator()
        {
            // Supplies the MoveNext and Current members that foreach looks for, so foreach works
            // over an RPNExpression without it implementing IEnumerable.
            return new RPNEnumerator(this);
        }

        public class RPNEnumerator
        {
            private int _index;
            private RPNExpression _rpnExpression;

            public RPNEnumerator(RPNExpression rpnExpression)
            {
                this._rpnExpression = rpnExpression;
                // Starts before the first atom. Reading Current before the first MoveNext, or
                // after MoveNext has returned false, indexes outside the array and throws.
                this._index = -1;
            }

            public bool MoveNext()
            {
                this._index++;

                // Returns true while the advanced index is still inside _atoms, so a foreach stops
                // after the last atom.
                return this._index < this._rpnExpression._atoms.GetLength(0);
            }

            public void Reset()
            {
                _index = -1;
            }

            public RPNValue Current
            {
                get { return this._rpnExpression._atoms[this._index]; }
            }
        }

        /// <summary>
        /// Keeps only numeric and recognised operator tokens, in their original order, and silently
        /// discards everything else. Any leftover variable names or empty tokens therefore never
        /// reach Evaluate.
        /// </summary>
        private RPNValue[] getAtoms(string[] sAtoms)
        {
            List<RPNValue> atoms = new List<RPNValue>();

            foreach (string atom in sAtoms)
            {
                if (IsOperand(atom))
                    atoms.Add(new RPNValue(atom, RPNValueType.OPERAND));
                else
                    if (IsOperation(atom))
                     atoms.Add(new RPNValue(atom, RPNValueType.OPERATION));
            }

            return atoms.ToArray();
        }


        /// <summary>
        /// Maps comparison and logical results to 1 or 0 so they can stay on the int stack.
        /// </summary>
        private int boolToInt(bool boolean)
        {
            return boolean ? 1 : 0;
        }

        /// <summary>
        /// Treats any nonzero value as true, matching the usual C-style truth rule for the
        /// "&amp;&amp;", "||" and "!" operators.
        /// </summary>
        private bool intToBool(int integer)
        {
            return (integer != 0 ? true : false);
        }


    }
}
