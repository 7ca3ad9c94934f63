using System.Linq.Expressions;
using Microsoft.EntityFrameworkCore.Query;

namespace BrivoVik.DAL
{
    /// <summary>
    /// EF Core 3.1's relational preprocessor, with Visual Basic's string comparisons first rewritten into
    /// forms it translates (VisualBasicStringComparisonVisitor).
    /// </summary>
    public class VisualBasicQueryTranslationPreprocessor : RelationalQueryTranslationPreprocessor
    {
        public VisualBasicQueryTranslationPreprocessor(QueryTranslationPreprocessorDependencies dependencies, RelationalQueryTranslationPreprocessorDependencies relationalDependencies, QueryCompilationContext queryCompilationContext)
            : base(dependencies, relationalDependencies, queryCompilationContext)
        {
        }

        public override Expression Process(Expression query)
        {
            return base.Process(new VisualBasicStringComparisonVisitor().Visit(query));
        }
    }
}
