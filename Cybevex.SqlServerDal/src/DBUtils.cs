/*
 * Maps Guid.Empty to DBNull.Value so empty Guids are stored as database NULL.
 */
using System;

namespace Cybevex.SqlServerDal
{
    class DBUtils
    {
        public static object FromGuid(Guid value)
        {            
            if(value == Guid.Empty)
            {
                return DBNull.Value;
            }
            // Any other Guid is returned unchanged, boxed as object.
            return value;
        }
    }
}
