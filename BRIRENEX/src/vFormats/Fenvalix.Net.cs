/*
 * Reads and writes vCard and vCalendar content lines. vPropertyBase splits a line such as
 * NAME;PARAM=VALUE:text into a name, a parameter collection and a value, and renders it back with
 * quoting and line folding. vReader takes lines one at a time: BEGIN and END move it through a
 * stack of serializers, and every other named line is stored into the matching type object and
 * decoded at once. vRecur keeps recurrence rule parts in typed fields; it reuses vPropertyBase by
 * wrapping its value as "RRULE;...:" so that each rule part parses as a parameter. vRecurring
 * registers the properties shared by recurring calendar components and exposes typed accessors for
 * them, and vRequestStatus holds status fields.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Text;
using System.Xml.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.vFormats
{
    /// <summary>
    /// It represents property value base
    /// </summary>
    public class vPropertyBase
    {
        /// <summary>
        /// The four characters that drive both parsing and rendering: the quote wraps names or
        /// values that contain special characters, ';' separates parameters, '=' splits a parameter
        /// name from its value, and ':' ends the parameter list.
        /// </summary>
        private const char QuoteChar = '\"';
        private const char PropertyDelimiter = ';';
        private const char Equative = '=';
        private const char PropertyValueSeparator = ':';

        /// <summary>
        /// When true, Text appends Value verbatim instead of passing it through
        /// Utility.ConvertToCrLf; vRecur sets it when encoding.
        /// </summary>
        public bool DontConvertToCrLf { get; set; }

        /// <summary>
        /// Interpret replaces this with a fresh collection on every parse, so a reference taken
        /// from Params before a reparse no longer reflects this object.
        /// </summary>
        private vParamCollection _params = new vParamCollection();

        /// <summary>
        /// It creates instance
        /// </summary>
        public vPropertyBase()
        {
        }


        /// <summary>
        /// It creates instance of property base by using of value
        /// </summary>
        /// <param name="value"></param>
        public vPropertyBase(string value)
        {
            // Parses at once; a null value throws NullReferenceException in ContainsPropertyInfo,
            // which reads value.Length.
            Interpret(value);
        }

        /// <summary>
        /// It represents property values
        /// </summary>
        public string Value { get; set; }

        /// <summary>
        /// It represents connected params
        /// </summary>
        public vParamCollection Params
        {
            get { return _params; }
            set { _params = value; }
        }

        /// <summary>
        /// It represents property name
        /// </summary>
        public string PropertyName { get; set; }

        /// <summary>
        /// It decides what text to output based on implemented serialization
        /// </summary>
        public string Text
        {
            get
            {
                // Builds NAME;P1=V1;P2:Value. A parameter with an empty value is skipped unless
                // RenderIfEmpty is set on it; one that is kept with a name but no value is written
                // as the bare name.
                var propertyBuilder = new StringBuilder();
                propertyBuilder.Append(PropertyName);
                var paramBuilder = new StringBuilder();
                // Offset in propertyBuilder where the current physical line starts, so the width
                // test measures only the text written since the last fold.
                var lineCount = 0;

                foreach (vParam param in Params)
                {
                    if (!param.RenderIfEmpty && string.IsNullOrEmpty(param.Value))
                        continue;

                    // With an empty PropertyName the first parameter gets no leading ';', which
                    // lets vRecur render rule parts as FREQ=...;INTERVAL=....
                    if (propertyBuilder.Length > 0)
                        propertyBuilder.Append(PropertyDelimiter);

                    if (!string.IsNullOrEmpty(param.Name))
                    {
                        // A name containing ':', a quote, ';' or a space is wrapped in quotes so
                        // that Interpret reads it back as a single token.
                        if (param.Name.IndexOf(PropertyValueSeparator) > -1 ||
                            param.Name.IndexOf(QuoteChar) > -1 ||
                            param.Name.IndexOf(PropertyDelimiter) > -1 ||
                            param.Name.IndexOf(' ') > -1)
                            paramBuilder.Append(QuoteChar + param.Name + QuoteChar);
                        else
                            paramBuilder.Append(param.Name);
                    }
                    if (!string.IsNullOrEmpty(param.Name) && !string.IsNullOrEmpty(param.Value))
                    {
                        // Values get the same quoting test as names, so a value such as a:b is
                        // written as ="a:b".
                        if (param.Value.IndexOf(PropertyValueSeparator) > -1 ||
                            param.Value.IndexOf(QuoteChar) > -1 ||
                            param.Value.IndexOf(PropertyDelimiter) > -1 ||
                            param.Value.IndexOf(' ') > -1)
                            paramBuilder.Append(Equative.ToString() + QuoteChar + param.Value + QuoteChar);
                        else
                            paramBuilder.Append(Equative + param.Value);
                    }

                    // Folds before a parameter that would push the current line past 74
                    // characters. Example: the line starts at 0 and "ATTENDEE;" is 9 long; a
                    // 70-character parameter gives 9 + 70 - 0 = 79 > 74, so lineCount becomes 9
                    // and "\r " is inserted before it.
                    if (propertyBuilder.Length + paramBuilder.Length - lineCount > 74)
                    {
                        lineCount = propertyBuilder.Length;
                        // The fold goes after the ';' that was already appended, so the
                        // continuation line starts with a space and then the parameter.
                        propertyBuilder.Append("\r ");
                    }

                    propertyBuilder.Append(paramBuilder.ToString());
                    paramBuilder.Clear();
                }

                // The ':' is written even when Value is empty; vRecur relies on this and strips
                // the last character of Text.
                propertyBuilder.Append(':');
                if (!string.IsNullOrEmpty(Value))
                {
                    if (DontConvertToCrLf) propertyBuilder.Append(Value);
                    else propertyBuilder.Append(Utility.ConvertToCrLf(Value));
                }

                return propertyBuilder.ToString();
            }
            // Setting Text reparses the string and replaces PropertyName, Params and Value.
            set { Interpret(value); }
        }

        /// <summary>
        /// side is the caller's equativeIndex: 0 for text left of '=', 1 for text right of it. In
        /// Name mode only a left token is accepted, and it becomes PropertyName. In Params mode a
        /// left token appends a new parameter by name, and a right token sets the Value of the most
        /// recently added parameter.
        /// </summary>
        private void Add(int side, vInterpreterAddMode addMode, string value)
        {
            switch (addMode)
            {
                case vInterpreterAddMode.Name:
                    if (side != 0)
                        throw new Exception("Property name cannot be included with Equative Char");
                    PropertyName = value;
                    break;
                case vInterpreterAddMode.Params:
                    if (side == 0)
                        this.Params.Add(value);
                    else this.Params[this.Params.Count - 1].Value = value;
                    break;
            }
        }

        /// <summary>
        /// Runs the same state machine as Interpret but builds no tokens. It returns true at the
        /// first ':' outside quotes and false if there is none, and it throws the same "Invalid
        /// string area" errors. Interpret uses the result to decide whether the string has a name
        /// and parameter section at all.
        /// </summary>
        private bool ContainsPropertyInfo(string value)
        {
            var isQuotationOpen = false;
            var isInQuote = false;
            var hasEof = false;
            var equativeIndex = 0;
            var addMode = vInterpreterAddMode.Name;

            for (var i = 0; i < value.Length; i++)
            {
                // isInQuote here means a token has started, quoted or not: spaces before a token
                // are skipped, while spaces inside it are kept.
                if (value[i] == ' ' && !isInQuote)
                    continue;
                else if (value[i] == QuoteChar && i < value.Length - 1 && value[(i + 1)] == QuoteChar)
                    continue;
                else if (value[i] == QuoteChar && !isQuotationOpen && !isInQuote)
                {
                    isQuotationOpen = true;
                    isInQuote = true;
                }
                else if (value[i] == PropertyValueSeparator && !isQuotationOpen) return true;
                else if (value[i] == QuoteChar && isQuotationOpen)
                {
                    if (equativeIndex == 1) equativeIndex = 0; //ikinci eşitlikten geliyorsak.. sormak zorundayız..
                    addMode = addMode == vInterpreterAddMode.Name ? vInterpreterAddMode.Params : addMode;
                    isQuotationOpen = false;
                    isInQuote = false; //tırnak kapattık array okuması için
                    // hasEof marks that a quoted token has closed; any further token character
                    // before a ';', a '=' or the end of input throws.
                    hasEof = true;
                }
                else if (value[i] == Equative && !isQuotationOpen && equativeIndex == 0)
                {
                    if (equativeIndex > 1) throw new Exception("Equative character is not valid in this position");
                    equativeIndex++;
                    isInQuote = false; //tırnak kapattık array okuması için
                    hasEof = false;
                }
                else if (i == value.Length - 1 || value[i] == PropertyDelimiter)
                {
                    if (!isQuotationOpen)
                    {
                        if (i == value.Length - 1 && value[i] != PropertyDelimiter)
                        {
                            if (hasEof) throw new Exception("Invalid string area");
                            isInQuote = true;
                        }
                        if (equativeIndex == 1) equativeIndex = 0; //ikinci eşitlikten geliyorsak.. sormak zorundayız..
                        addMode = addMode == vInterpreterAddMode.Name ? vInterpreterAddMode.Params : addMode;
                        equativeIndex = 0;
                        isInQuote = false; //tırnak kapattık array okuması için
                        hasEof = false;
                    }
                    else
                    {
                        if (hasEof) throw new Exception("Invalid string area");
                        isInQuote = true;
                    }
                }
                else
                {
                    if (hasEof) throw new Exception("Invalid string area");
                    isInQuote = true;
                }
            }
            // No unquoted ':' was found, so the input has no name or parameter part.
            return false;
        }
        /// <summary>
        /// Splits value into PropertyName, Params and Value in one left-to-right scan. builder
        /// collects the current token, equativeIndex says whether that token sits left (0) or right
        /// (1) of '=', and addMode starts at Name and switches to Params once the first token ends.
        /// Everything after the first unquoted ':' becomes Value and is not parsed. Example:
        /// SUMMARY;LANGUAGE=en:Hi gives PropertyName SUMMARY, one parameter LANGUAGE with value en,
        /// and Value Hi.
        /// </summary>
        private void Interpret(string value)
        {
            Params = new vParamCollection();
            if (!ContainsPropertyInfo(value))
            {
                // Input with no unquoted ':' is kept whole as Value with an empty name; for
                // example, plain text stays plain text.
                PropertyName = "";
                Value = value;
                return;
            }

            var builder = new StringBuilder();
            var isQuotationOpen = false;
            var isInQuote = false;
            var hasEof = false;
            var equativeIndex = 0;
            var addMode = vInterpreterAddMode.Name;

            for (var i = 0; i < value.Length; i++)
            {
                if (value[i] == ' ' && !isInQuote)
                    continue;
                else if (value[i] == QuoteChar && i < value.Length - 1 && value[(i + 1)] == QuoteChar)
                    builder.Append(QuoteChar);
                else if (value[i] == QuoteChar && !isQuotationOpen && !isInQuote)
                {
                    isQuotationOpen = true;
                    isInQuote = true;
                }
                else if (value[i] == PropertyValueSeparator && !isQuotationOpen)
                {
                    // Flushes the pending token, such as the en of LANGUAGE=en, before taking the
                    // rest of the line unparsed as Value.
                    if (isInQuote) Add(equativeIndex, addMode, builder.ToString());
                    Value = value.Substring(i + 1, value.Length - i - 1);
                    return;
                }
                else if (value[i] == QuoteChar && isQuotationOpen)
                {
                    // Quoted text is only allowed for parameters; a quoted first token throws.
                    if (addMode == vInterpreterAddMode.Name)
                        throw new Exception("Property name cannot be included with Quote Char");
                    Add(equativeIndex, addMode, builder.ToString());
                    if (equativeIndex == 1) equativeIndex = 0; //ikinci eşitlikten geliyorsak.. sormak zorundayız..
                    addMode = addMode == vInterpreterAddMode.Name ? vInterpreterAddMode.Params : addMode;
                    isQuotationOpen = false;
                    isInQuote = false; //tırnak kapattık array okuması için
                    builder.Clear();
                    hasEof = true;
                }
                else if (value[i] == Equative && !isQuotationOpen && equativeIndex == 0)
                {
                    if (equativeIndex > 1) throw new Exception("Equative character is not valid in this position");
                    // Only the first '=' of a parameter splits it. Once equativeIndex is 1 this
                    // branch is skipped, so in X;A=b=c: the second '=' falls to the final else and
                    // A gets the value b=c.
                    if (isInQuote) Add(equativeIndex, addMode, builder.ToString());
                    equativeIndex++; //eşitliği soldan sağa oku dolum için
                    builder.Clear();
                    isInQuote = false; //tırnak kapattık array okuması için
                    hasEof = false;
                }
                else if (i == value.Length - 1 || value[i] == PropertyDelimiter)
                {
                    if (!isQuotationOpen)
                    {
                        // The last character has no delimiter after it, so it is appended and
                        // flushed here; coming right after a closed quoted token, it throws
                        // instead.
                        if (i == value.Length - 1 && value[i] != PropertyDelimiter)
                        {
                            if (hasEof) throw new Exception("Invalid string area");  //her şey tırnak içinde olmalı
                            builder.Append(value[i]);
                            isInQuote = true;
                        }

                        // End of a token: flush it, move from Name to Params after the first
                        // token, and reset to the left side for the next parameter.
                        if (isInQuote) Add(equativeIndex, addMode, builder.ToString());
                        if (equativeIndex == 1) equativeIndex = 0; //ikinci eşitlikten geliyorsak.. sormak zorundayız..
                        addMode = addMode == vInterpreterAddMode.Name ? vInterpreterAddMode.Params : addMode;
                        equativeIndex = 0;
                        isInQuote = false; //tırnak kapattık array okuması için
                        builder.Clear();
                        hasEof = false;
                    }
                    else
                    {
                        // A ';' inside an open quote is literal text; if it is the final
                        // character, the unterminated quoted token is flushed as it stands.
                        if (hasEof) throw new Exception("Invalid string area");  //her şey tırnak içinde olmalı
                        builder.Append(value[i]);
                        if (i == value.Length - 1) Add(equativeIndex, addMode, builder.ToString());
                        isInQuote = true;
                    }
                }
                else
                {
                    // An ordinary character extends the current token, which is flushed if this is
                    // the last character of the input.
                    if (hasEof) throw new Exception("Invalid string area");  //her şey tırnak içinde olmalı
                    builder.Append(value[i]);
                    if (i == value.Length - 1) Add(equativeIndex, addMode, builder.ToString());
                    isInQuote = true; //tırnak kapatıldıktan sonra tekrar açıldı
                }
            }
        }
    }
    /// <summary>
    /// It decodes file
    /// </summary>
    internal class vReader : IDisposable
    {
        /// <summary>
        /// Holds the parents of the component being read: BEGIN pushes the current serializer and
        /// the matching END pops back to it.
        /// </summary>
        private Stack<vSerializer> _serializerStack = new Stack<vSerializer>();
        /// <summary>
        /// Created lazily through ValueContainer; when it is not null, DecodeLastType copies its
        /// text over LastType.Value and then drops it.
        /// </summary>
        private StringBuilder _valueContainer;
        private StringBuilder ValueContainer
        {
            get
            {
                _valueContainer = _valueContainer ?? new StringBuilder();
                return _valueContainer;
            }
        }

        /// <summary>
        /// Set from the most recent BEGIN whose component implements IvVersioning; while it is
        /// null, DecodeLastType decodes nothing.
        /// </summary>
        public IvVersioning CurrentVersion { get; set; }
        public int CurrentLine { get; set; }

        /// <summary>
        /// Name of the property the current line belongs to. A line with no name keeps it, and it
        /// is cleared after a property line has been stored.
        /// </summary>
        private string LastProp { get; set; }

        private vSerializer CurrentSerializer { get; set; }

        private vTypeBase LastType { get; set; }

        private vFormatType Format { get; set; }

        private Stack<vSerializer> SerializerStack
        {
            get { return _serializerStack; }
        }

        /// <summary>
        /// Decodes the pending LastType with the version type that matches CurrentVersion.Format;
        /// any format other than vCalendar or vCard throws ArgumentOutOfRangeException.
        /// </summary>
        private void DecodeLastType()
        {
            if (LastType != null && CurrentVersion != null)
            {
                if (_valueContainer != null)
                    LastType.Value = _valueContainer.ToString();
                _valueContainer = null;

                switch (CurrentVersion.Format)
                {
                    case vFormatType.vCalendar:
                        LastType.Decode((vCalenderVersion)CurrentVersion.Version);
                        break;
                    case vFormatType.vCard:
                        LastType.Decode((vCardVersion)CurrentVersion.Version);
                        break;
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
        }

        /// <summary>
        /// It interprets line
        /// </summary>
        /// <param name="value"></param>
        public void Interpret(string value)
        {
            // Handles one content line. BEGIN switches to a child serializer, the matching END
            // returns to the parent, and any other named property is stored into its type object
            // and decoded at once.
            var valueInterpreter = new vPropertyBase(value);

            if (!string.IsNullOrEmpty(valueInterpreter.PropertyName))
                LastProp = valueInterpreter.PropertyName;

            CurrentLine++;

            // The reader already starts on the root serializer, so the root's own BEGIN line is
            // skipped instead of being pushed again.
            if (CurrentLine == 1 && (value == CurrentSerializer.vComponentBegin))
                return;

            if (LastProp == "BEGIN")
            {
                SerializerStack.Push(CurrentSerializer);
                // The BEGIN line's value selects the child entry in the current serializer.
                var prop = CurrentSerializer[valueInterpreter.Value];
                if (((IvType)prop.Value).IsIterative)
                {
                    var item = ((ICloudIterative)prop.Value).Add();
                    CurrentSerializer = ((IvProeprtyHolder)item).vProperties;
                    if (item is IvVersioning)
                        CurrentVersion = (IvVersioning)item;
                }
                else
                {
                    if (prop.Value is IvVersioning)
                        CurrentVersion = (IvVersioning)prop.Value;
                    CurrentSerializer = ((IvProeprtyHolder)CurrentSerializer[valueInterpreter.Value].Value).vProperties;
                }

                return;
            }
            // END closes only when the whole line equals the current serializer's end line;
            // otherwise the check below returns and the line is ignored.
            if (LastProp == "END" && CurrentSerializer.vComponentEnd == value)
            {
                // The constructor pushed the root as well, so the outermost END pops back to the
                // root; CurrentSerializer becomes null only when END arrives with an empty stack.
                CurrentSerializer = SerializerStack.Count == 0 ? null : SerializerStack.Pop();
                LastType = null;
                return;
            }

            if (LastProp == "BEGIN" || LastProp == "END") return;

            var currentProp = CurrentSerializer[LastProp];
            // An iterative property gets a new entry for each line, while a single property object
            // is reused and overwritten.
            if (((IvType)currentProp.Value).IsIterative)
                LastType = (vTypeBase)((ICloudIterative)currentProp.Value).Add();
            else LastType = (vTypeBase)currentProp.Value;
            // Parameters are replaced, not merged, so a repeated single property keeps only the
            // last line's parameters.
            LastType.Params.Clear();
            foreach (vParam p in valueInterpreter.Params)
            {
                LastType.Params.Add(p);
            }
            LastType.Value = valueInterpreter.Value;

            // Cleared so that the next line's own name selects the target property.
            LastProp = "";
            DecodeLastType();
        }

        /// <summary>
        /// It creates instance by using serilaizer
        /// </summary>
        /// <param name="serializer"></param>
        public vReader(vSerializer serializer)
        {
            CurrentSerializer = serializer;
            // The root is pushed here as well as made current, which is what the outermost END
            // pops.
            SerializerStack.Push(serializer);
        }

        /// <summary>
        /// It decodes memory
        /// </summary>
        public void Dispose()
        {
            // Runs DecodeLastType on whatever LastType holds when reading ends.
            DecodeLastType();
        }
    }

    /// <summary>
    /// Recurrence rule value. Decode turns the rule parts in Value (FREQ, UNTIL, the BY lists,
    /// INTERVAL, WKST) into typed fields, and Encode writes them back; both parse the text as the
    /// parameters of an RRULE line through vPropertyBase.
    /// </summary>
    public class vRecur : vTypeBase
    {
        private int? _interval;
        private int? _weekDay;
        private vPropertyBase _valueInterpreter = new vPropertyBase();

        private vPropertyBase ValueInterpreter
        {
            get { return _valueInterpreter; }
            set { _valueInterpreter = value; }
        }

        private vCalendarRecurrenceFrequency? _frequency = null;
        private DateTime? _until;
        /// <summary>
        /// Decode replaces the BY lists wholesale, so a list obtained from a getter before a Decode
        /// no longer tracks this object.
        /// </summary>
        private List<VDay> _byDay = new List<VDay>();
        private List<int> _byMonth = new List<int>();
        private List<int> _byYear = new List<int>();
        private List<int> _bySecond = new List<int>();
        private List<int> _byMinute = new List<int>();
        private List<int> _byHour = new List<int>();
        private List<int> _byMonthDay = new List<int>();
        private List<int> _byYearDay = new List<int>();
        private List<int> _byWeekNo = new List<int>();
        private List<int> _bySetPos = new List<int>();

        public vRecur()
        { }

        public vCalendarRecurrenceFrequency? Frequency
        {
            get { return _frequency; }
            set { _frequency = value; }
        }

        public List<VDay> ByDay
        {
            get { return _byDay; }
        }

        public List<int> ByMonth
        {
            get { return _byMonth; }
        }

        public List<int> ByYear
        {
            get { return _byYear; }
        }

        public List<int> BySecond
        {
            get { return _bySecond; }
        }

        public List<int> ByMinute
        {
            get { return _byMinute; }
        }

        public List<int> ByHour
        {
            get { return _byHour; }
        }

        public List<int> ByMonthDay
        {
            get { return _byMonthDay; }
        }

        public List<int> ByYearDay
        {
            get { return _byYearDay; }
        }

        public List<int> ByWeekNo
        {
            get { return _byWeekNo; }
        }

        public List<int> BySetPos
        {
            get { return _bySetPos; }
        }

        public int? Interval
        {
            get { return _interval; }
            set { _interval = value; }
        }

        /// <summary>
        /// WKST, the first day of the week, as a DayOfWeek value.
        /// </summary>
        public int? WeekDay
        {
            // Holds the int of the DayOfWeek, so SU is stored as 0 and MO as 1.
            get { return _weekDay; }
            set { _weekDay = value; }
        }

        public DateTime? Until
        {
            get { return _until; }
            set { _until = value; }
        }

        public override void Encode(vCardVersion version)
        {
            // Only parses Value into the private interpreter and leaves Value unchanged; a null
            // Value throws.
            ValueInterpreter = new vPropertyBase(Value);
        }

        /// <summary>
        /// Splits on ',' and converts each part. Null or empty input gives an empty list, while an
        /// empty part, as in 1,,2, makes Convert.ToInt32 throw FormatException.
        /// </summary>
        List<int> ImportToNumberList(string value)
        {
            if (string.IsNullOrEmpty(value)) return new List<int>();
            List<int> list = new List<int>();
            foreach (string number in value.Split(','))
                list.Add(Convert.ToInt32(number));
            return list;
        }

        string ConvertToNumberList(List<int> value)
        {
            var str = new StringBuilder();
            foreach (int number in value)
            {
                if (str.Length > 0) str.Append(",");
                str.Append(number.ToString());
            }
            return str.ToString();
        }

        /// <summary>
        /// Parses BYDAY entries such as -1MO, +2TU, MO or 20. index2 ends the leading run of sign
        /// and digit characters, and index1 is the first other character. For -1MO, index2 = 1, so
        /// Day = -1 and Sign = MinusSign; index1 = 2, and MO gives Monday.
        /// </summary>
        List<VDay> ImportToDayList(string value)
        {
            if (string.IsNullOrEmpty(value)) return new List<VDay>();
            List<VDay> list = new List<VDay>();
            foreach (string day in value.Split(','))
            {
                if (string.IsNullOrEmpty(day)) continue;
                var index1 = -1;
                var index2 = -1;
                for (var i = 0; i < day.Length; i++)
                {
                    if (day[i] == '-' || day[i] == '+' || (day[i] >= '0' && day[i] <= '9'))
                        index2 = i;
                    if (day[i] != '-' && day[i] != '+')
                    {
                        if (day[i] < '0' || day[i] > '9')
                        {
                            index1 = i;
                            break;
                        }
                    }
                }

                var vDay = new VDay();
                if (index2 != -1)
                {
                    // Day keeps its sign, for example -1; ConvertToDayList writes Math.Abs(Day)
                    // and restores the sign from Sign.
                    vDay.Day = Convert.ToInt32(day.Substring(0, index2 + 1));
                    if (day[0] == '+') vDay.Sign = vSign.PlusSign;
                    if (day[0] == '-') vDay.Sign = vSign.MinusSign;
                }
                if (index1 != -1)
                {
                    // Reads exactly two letters: a single trailing letter makes Substring throw,
                    // extra letters are ignored, and an unknown code leaves DayOfWeek as it was on
                    // the new VDay.
                    switch (day.Substring(index1, 2))
                    {
                        case "SU": vDay.DayOfWeek = DayOfWeek.Sunday; break;
                        case "MO": vDay.DayOfWeek = DayOfWeek.Monday; break;
                        case "TU": vDay.DayOfWeek = DayOfWeek.Tuesday; break;
                        case "WE": vDay.DayOfWeek = DayOfWeek.Wednesday; break;
                        case "TH": vDay.DayOfWeek = DayOfWeek.Thursday; break;
                        case "FR": vDay.DayOfWeek = DayOfWeek.Friday; break;
                        case "SA": vDay.DayOfWeek = DayOfWeek.Saturday; break;
                    }
                }
                list.Add(vDay);
            }
            return list;
        }

        /// <summary>
        /// Inverse of ImportToDayList: writes the sign, the absolute Day and the two-letter code,
        /// joined by commas. For example, Sign MinusSign, Day -1 and Monday give -1MO.
        /// </summary>
        string ConvertToDayList(List<VDay> value)
        {
            var str = new StringBuilder();
            foreach (VDay day in value)
            {
                if (str.Length > 0) str.Append(",");
                var dayOfWeek = "";
                switch (day.DayOfWeek)
                {
                    case DayOfWeek.Sunday: dayOfWeek = "SU"; break;
                    case DayOfWeek.Monday: dayOfWeek = "MO"; break;
                    case DayOfWeek.Tuesday: dayOfWeek = "TU"; break;
                    case DayOfWeek.Wednesday: dayOfWeek = "WE"; break;
                    case DayOfWeek.Thursday: dayOfWeek = "TH"; break;
                    case DayOfWeek.Friday: dayOfWeek = "FR"; break;
                    case DayOfWeek.Saturday: dayOfWeek = "SA"; break;
                    default:
                        // Reached for a DayOfWeek outside Sunday to Saturday, such as an
                        // out-of-range int cast from WeekDay.
                        throw new ArgumentOutOfRangeException();
                }
                str.Append(((day.Sign == vSign.MinusSign) ? "-" : ((day.Sign == vSign.PlusSign) ? "+" : "")) + (day.Day.HasValue ? Math.Abs(day.Day.Value).ToString() : "") + dayOfWeek);
            }
            return str.ToString();
        }

        public override void Decode(vCalenderVersion version)
        {
            // Assigning Text reparses and replaces the constructor's parse. Wrapping the value as
            // RRULE;FREQ=WEEKLY;BYDAY=MO,WE: makes each rule part a parameter and leaves Value
            // empty.
            var decodeString = new vPropertyBase(Value);
            decodeString.Text = "RRULE;" + Value + ":";
            // With an empty name, Text later renders only the parameters, as
            // FREQ=WEEKLY;BYDAY=MO,WE:.
            decodeString.PropertyName = "";

            // Unknown FREQ values leave Frequency unchanged.
            if (!string.IsNullOrEmpty(decodeString.Params["FREQ"].Value))
                switch (decodeString.Params["FREQ"].Value)
                {
                    case "DAILY": Frequency = vCalendarRecurrenceFrequency.Daily; break;
                    case "WEEKLY": Frequency = vCalendarRecurrenceFrequency.Weekly; break;
                    case "MONTHLY": Frequency = vCalendarRecurrenceFrequency.Monthly; break;
                    case "YEARLY": Frequency = vCalendarRecurrenceFrequency.Yearly; break;
                    case "HOURLY": Frequency = vCalendarRecurrenceFrequency.Hourly; break;
                    case "MINUTELY": Frequency = vCalendarRecurrenceFrequency.Minutely; break;
                    case "SECONDLY": Frequency = vCalendarRecurrenceFrequency.Secondly; break;
                }

            // Every field is overwritten below, so a part missing from Value clears the field that
            // was set for it earlier.
            _until = (!string.IsNullOrEmpty(decodeString.Params["UNTIL"].Value)) ? Utility.Iso8601ToDate(decodeString.Params["UNTIL"].Value) : (DateTime?)null;
            _bySetPos = ImportToNumberList(decodeString.Params["BYSETPOS"].Value);
            _byDay = ImportToDayList(decodeString.Params["BYDAY"].Value);
            _byMonth = ImportToNumberList(decodeString.Params["BYMONTH"].Value);
            _byYear = ImportToNumberList(decodeString.Params["BYYEAR"].Value);
            _bySecond = ImportToNumberList(decodeString.Params["BYSECOND"].Value);
            _byMinute = ImportToNumberList(decodeString.Params["BYMINUTE"].Value);
            _byHour = ImportToNumberList(decodeString.Params["BYHOUR"].Value);
            _byMonthDay = ImportToNumberList(decodeString.Params["BYMONTHDAY"].Value);
            _byYearDay = ImportToNumberList(decodeString.Params["BYYEARDAY"].Value);
            _byWeekNo = ImportToNumberList(decodeString.Params["BYWEEKNO"].Value);
            _interval = (!string.IsNullOrEmpty(decodeString.Params["INTERVAL"].Value)) ? Convert.ToInt32(decodeString.Params["INTERVAL"].Value) : (int?)null;
            // WKST keeps only the day of the first entry, as an int; for example, SU gives 0.
            _weekDay = (!string.IsNullOrEmpty(decodeString.Params["WKST"].Value)) ? (int)ImportToDayList(decodeString.Params["WKST"].Value)[0].DayOfWeek : (int?)null;

            // Value is rewritten from the parsed parameters without the trailing ':' that Text
            // always adds. Text may insert "\r " folds when the parts run past 74 characters.
            Value = decodeString.Text.Substring(0, decodeString.Text.Length - 1);
        }

        /// <summary>
        /// Starts from the current Value parsed as parameters and overwrites the parts this class
        /// models, so any other part already in Value, such as COUNT, is rendered again unchanged.
        /// </summary>
        public override void Encode(vCalenderVersion version)
        {
            DontConvertToCrLf = true;
            var encodeString = new vPropertyBase("RRULE;" + Value + ":");
            encodeString.DontConvertToCrLf = true;
            encodeString.PropertyName = "";

            // With no Frequency, any FREQ already in Value stays as parsed.
            if (Frequency.HasValue && Frequency.HasValue)
            {
                switch (Frequency.Value)
                {
                    case vCalendarRecurrenceFrequency.Secondly: encodeString.Params["FREQ"].Value = "SECONDLY"; break;
                    case vCalendarRecurrenceFrequency.Minutely: encodeString.Params["FREQ"].Value = "MINUTELY"; break;
                    case vCalendarRecurrenceFrequency.Hourly: encodeString.Params["FREQ"].Value = "HOURLY"; break;
                    case vCalendarRecurrenceFrequency.Daily: encodeString.Params["FREQ"].Value = "DAILY"; break;
                    case vCalendarRecurrenceFrequency.Weekly: encodeString.Params["FREQ"].Value = "WEEKLY"; break;
                    case vCalendarRecurrenceFrequency.Monthly: encodeString.Params["FREQ"].Value = "MONTHLY"; break;
                    case vCalendarRecurrenceFrequency.Yearly: encodeString.Params["FREQ"].Value = "YEARLY"; break;
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }

            // A null or empty value lets Text drop that part unless its parameter has
            // RenderIfEmpty set.
            encodeString.Params["UNTIL"].Value = (!_until.HasValue) ? null : Utility.DateTimeToIso(_until.Value, "", "", "");
            encodeString.Params["BYSETPOS"].Value = (BySetPos.Count > 0) ? ConvertToNumberList(BySetPos) : "";
            encodeString.Params["BYDAY"].Value = (ByDay.Count > 0) ? ConvertToDayList(ByDay) : "";
            encodeString.Params["BYMONTH"].Value = (ByMonth.Count > 0) ? ConvertToNumberList(ByMonth) : "";
            encodeString.Params["BYYEAR"].Value = (ByYear.Count > 0) ? ConvertToNumberList(ByYear) : "";
            encodeString.Params["BYSECOND"].Value = (BySecond.Count > 0) ? ConvertToNumberList(BySecond) : "";
            encodeString.Params["BYMINUTE"].Value = (ByMinute.Count > 0) ? ConvertToNumberList(ByMinute) : "";
            encodeString.Params["BYHOUR"].Value = (ByHour.Count > 0) ? ConvertToNumberList(ByHour) : "";
            encodeString.Params["BYMONTHDAY"].Value = (ByMonthDay.Count > 0) ? ConvertToNumberList(ByMonthDay) : "";
            encodeString.Params["BYYEARDAY"].Value = (ByYearDay.Count > 0) ? ConvertToNumberList(ByYearDay) : "";
            encodeString.Params["BYWEEKNO"].Value = (ByWeekNo.Count > 0) ? ConvertToNumberList(ByWeekNo) : "";
            encodeString.Params["INTERVAL"].Value = (Interval.HasValue) ? Interval.Value.ToString() : "";
            // WeekDay is turned back into its two-letter code through ConvertToDayList; for
            // example, 1 gives MO, and values outside 0 to 6 throw.
            encodeString.Params["WKST"].Value = (WeekDay.HasValue) ? ConvertToDayList(new List<VDay> { new VDay { DayOfWeek = (DayOfWeek)WeekDay.Value } }) : "";
            // Drops the trailing ':' so that Value holds only the rule parts.
            Value = encodeString.Text.Substring(0, encodeString.Text.Length - 1);
        }

        public override vValueType ValueType
        {
            get
            {
                return vValueType.Recur;
            }
        }
    }
    /// <summary>
    /// Base for recurring calendar components. Each accessor reads or writes an entry in
    /// vProperties by key, and InitProperties registers those keys with their value types.
    /// </summary>
    public abstract class vRecurring<TParticipationStatus> : vCalendarComponent<TParticipationStatus>
        where TParticipationStatus : struct
    {
        public vRecurringClass Classification
        {
            get
            {
                vRecurringClass description;
                // The parse ignores case; a CLASS that is unrecognised or missing gives
                // default(vRecurringClass), because the result of TryParse is not checked.
                Enum.TryParse<vRecurringClass>(vProperties.GetProperty<vTextString>("CLASS").Value,true, out description);
                return description;
            }
            set
            {
                // Stores the enum member's name in upper case.
                vProperties.GetProperty<vTextString>("CLASS").Value = value.ToString().ToUpper();
            }
        }
        public DateTime? LastModified
        {
            get
            {
                return vProperties.GetProperty<vDateTime>("LAST-MOD").DateTimeValue;
            }
            set
            {
                vProperties.GetProperty<vDateTime>("LAST-MOD").DateTimeValue = value;
            }
        }
        public long? Sequence
        {
            get { return vProperties.GetProperty<vInteger>("SEQ").Value; }
            set
            {
                vProperties.GetProperty<vInteger>("SEQ").Value = value;
            }
        }
        public string Summary
        {
            get
            {
                return vProperties.GetProperty<vTextString>("SUMMARY").Value;
            }
            set { vProperties.GetProperty<vTextString>("SUMMARY").Value = value; }
        }
        public string RecurId
        {
            get
            {
                return vProperties.GetProperty<vTextString>("RECURID").Value;
            }
            set { vProperties.GetProperty<vTextString>("RECURID").Value = value; }
        }
        public vTypeCollection<vData> Attachments
        {
            get { return vProperties.GetProperty<vTypeCollection<vData>>("ATTACH"); }
        }
        public StringList Categories
        {
            get { return vProperties.GetProperty<vTextMemo>("CATEGORIES").Value; }
        }
        public DateTime? Created
        {
            get
            {
                return vProperties.GetProperty<vDateTime>("CREATED").DateTimeValue;
            }
            set { vProperties.GetProperty<vDateTime>("CREATED").DateTimeValue = value; }
        }
        public StringList Description
        {
            get { return vProperties.GetProperty<vTextMemo>("DESCRIPTION").Value; }
        }
        public vTypeCollection<vTextString> Contacts
        {
            get { return vProperties.GetProperty<vTypeCollection<vTextString>>("CONTACT"); }
        }
        public vTypeCollection<vDateTime> ExceptionDates
        {
            get { return vProperties.GetProperty<vTypeCollection<vDateTime>>("EXDATE");  }
        }
        public vTypeCollection<vRecur> ExceptionRules
        {
            get { return vProperties.GetProperty<vTypeCollection<vRecur>>("EXRULE"); }
        }
        public string Related
        {
            get { return vProperties.GetProperty<vTextString>("RELATED").Value; }
            set { vProperties.GetProperty<vTextString>("RELATED").Value = value; }
        }
        public vTypeCollection<vDateTime> RecurrenceDates
        {
            get { return vProperties.GetProperty<vTypeCollection<vDateTime>>("RDATE"); }
        }
        public vTypeCollection<vRecur> RecurrenceRules
        {
            get { return vProperties.GetProperty<vTypeCollection<vRecur>>("RRULE"); }
        }
        public vGeoLocation Geo
        {
            get { return vProperties.GetProperty<vGeoLocation>("GEO"); }
        }
        public vComponentCollection<vAlarm> Alarms
        {
            get { return _alarms; }
            set { _alarms = value; }
        }
        public vTypeCollection<vTextMemo> Comment
        {
            get { return vProperties.GetProperty<vTypeCollection<vTextMemo>>("COMMENT"); }
        }
        /// <summary>
        /// The third argument is true exactly for the keys exposed above as vTypeCollection:
        /// ATTACH, CONTACT, EXDATE, EXRULE, RDATE, RRULE and COMMENT. DTEND and STATUS are
        /// registered but have no accessor here.
        /// </summary>
        public override void InitProperties()
        {
            base.InitProperties();
            vProperties.Add("LAST-MOD", vValueType.DateTime, false, false);
            vProperties.Add("DTEND", vValueType.DateTimeExtended, false, false);
            vProperties.Add("SEQ", vValueType.Integer, false, false);
            vProperties.Add("SUMMARY", vValueType.Text, false, false);
            vProperties.Add("CLASS", vValueType.Text, false, false);
            vProperties.Add("RECURID", vValueType.Text, false, false);
            vProperties.Add("ATTACH", vValueType.Data, true, false);
            vProperties.Add("CATEGORIES", vValueType.TextComma, false, false);
            vProperties.Add("CREATED", vValueType.DateTime, false, false);
            vProperties.Add("DESCRIPTION", vValueType.TextMemo, false, false);
            vProperties.Add("CONTACT", vValueType.Text, true, false);
            vProperties.Add("EXDATE", vValueType.DateTime, true, false);
            vProperties.Add("EXRULE", vValueType.Recur, true, false);
            vProperties.Add("RELATED", vValueType.Text, false, false);
            vProperties.Add("RDATE", vValueType.DateTime, true, false);
            vProperties.Add("RRULE", vValueType.Recur, true, false);
            vProperties.Add("GEO", vValueType.GeoLocation, false, false);
            vProperties.Add("STATUS", vValueType.Text, false, false);
            vProperties.Add("COMMENT", vValueType.TextMemo, true, false);
            // Registers VALARM as a child component using the _alarms instance held at the time of
            // this call.
            vProperties.AddComponent("VALARM", _alarms);
        }

        /// <summary>
        /// Field initializers run before any constructor body, including the base one, so _alarms
        /// is not null whenever InitProperties runs.
        /// </summary>
        private vComponentCollection<vAlarm> _alarms = new vComponentCollection<vAlarm>();
    }

    /// <summary>
    /// Holds a status code, its description and extra data; Encode for vCalendar does nothing, so
    /// these values are not written into Value here.
    /// </summary>
    public class vRequestStatus : vTypeBase
    { 
        #region Properties

        public int StateCode { get; set; }

        public string StateDescription { get; set; }

        public string ExtendedData { get; set; }

        #endregion
        public override void Encode(vCalenderVersion version)
        {
        }
    }
}
