/*
 * Carries a calendar user address together with its CN, DELEGATED-FROM and CUTYPE parameters.
 * Encode copies them into Params and the base text value, and Decode copies them back out.
 */
using BRIRENEX.Common;

namespace BRIRENEX.vFormats
{
    public class vCalAddress: vTypeBase
    {
        public string Value { get; set; }

        public string CommonName { get; set; }

        public StringList DelegatedFrom 
        { 
            get
            {
                return _delegatedFrom;
            }
            set
            {
                _delegatedFrom = value;
            }
        }

        public vEventCuType CuType
        {
            get
            {
                return _cuType;
            }
            set
            {
                _cuType = value;
            }
        }

        public StringList DelgatedTo
        {
            get
            {
                return _delgatedTo;
            }
            set
            {
                _delgatedTo = value;
            }
        }

        public override void Encode(vCalenderVersion version)
        {
            Params["CN"].Value = CommonName;
            Params["DELEGATED-FROM"].Value = DelegatedFrom.CommaText;
            // The enum name is written in upper case, and Decode parses it back while ignoring
            // case.
            Params["CUTYPE"].Value = CuType.ToString().ToUpper();
            base.Value = Value;
        }

        public override void Decode(vCalenderVersion version)
        {
            Value = base.Value;
            CommonName = Params["CN"].Value;
            DelegatedFrom.CommaText = Params["DELEGATED-FROM"].Value;
            // TryParse writes straight into the backing field. When CUTYPE is missing or
            // unrecognised, the field receives the enum's default value rather than keeping its
            // previous value.
            System.Enum.TryParse<vEventCuType>(Params["CUTYPE"].Value, true, out _cuType);
        }

        public override vValueType ValueType { get { return vValueType.CalAddress; } }

        /// <summary>
        /// The delegation lists start as empty lists rather than null, which Encode and Decode rely
        /// on when they use CommaText.
        /// </summary>
        private StringList _delegatedFrom = new StringList();
        private vEventCuType _cuType;
        private StringList _delgatedTo = new StringList();
    }
}
