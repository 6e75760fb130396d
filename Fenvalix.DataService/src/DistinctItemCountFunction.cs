/*
 * Registers a DevExpress custom aggregate that counts distinct long values across all the rows it
 * is given. The function class only describes the operator. GetAggregationContextType hands
 * DevExpress the DistinctItemCountAggregateState type, whose instance receives each row's operand
 * in Process and reports the size of its set from GetResult. Direct evaluation throws, so the
 * function works only as an aggregate.
 */
using DevExpress.Data.Filtering;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

namespace Fenvalix.DataService
{
    public class DistinctItemCountFunction : ICustomAggregateFunction, ICustomFunctionOperator, ICustomFunctionOperatorBrowsable, ICustomFunctionCategory
    {
        public string Name => "DistinctItemCount";
        public int MinOperandCount => 1;

        public int MaxOperandCount => 1;

        public string Description => "Displays the number of unique Subjects included in the field";

        public DevExpress.Data.Filtering.FunctionCategory Category => DevExpress.Data.Filtering.FunctionCategory.Custom;

        public string FunctionCategory => "Aggregate";

        public object Evaluate(params object[] operands)
        {
            throw new NotSupportedException("DistinctItemCount is only evaluated as an aggregate.");
        }

        public Type GetAggregationContextType(Type inputType)
        {
            return typeof(DistinctItemCountAggregateState);
        }

        public bool IsValidOperandCount(int count)
        {
            return count <= MaxOperandCount && count >= MinOperandCount;
        }

        public bool IsValidOperandType(int operandIndex, int operandCount, Type type)
        {
            // Only operand position 0 is accepted. Its type is not checked here, but Process later
            // expects a List<long>.
            return IsValidOperandCount(operandCount) && operandIndex == 0;
        }

        public System.Type ResultType(params Type[] operands)
        {
            return typeof(int);
        }
    }

    internal class DistinctItemCountAggregateState : ICustomAggregateFunctionContext<object, int>
    {
        private HashSet<long> values = new HashSet<long>();

        public int GetResult()
        {
            return values.Count;
        }

        /// <summary>
        /// Each value is cast to List&lt;long&gt; and its items are added to the set, so rows [1,
        /// 2] and [2, 3] give a result of 3. A value of any other type makes the cast throw.
        /// </summary>
        public void Process(object value)
        {
            foreach (long i in (List<long>)value)
            {
                if (!values.Contains(i)) values.Add(i);
            }

        }
    }
}
