/*
 * Grants the permanent 24-7 product to a customer who has at least one paid invoice line for any
 * of a fixed set of invoice product ids. The query joins customer, invoice, invoice item and
 * invoice product. It ignores deleted records and zero-value invoices or lines, and keeps only the
 * earliest matching invoice.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace ElvaRia.License
{
    public class ElvaRia247Builder : IProductLicenseBuilder
    {
        public ProductLicense[] Build(CustomInfo ci)
        {
            DbAccess.Factory = new WSDbAcessFactory();

            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                // LIMIT 1 caps the result at one row, so the returned array holds zero or one
                // licence. The selected inv_date and office_id columns are not read.
                access.Sql = string.Format(@"SELECT C.customer_id, I.inv_date, C.office_id
                                    FROM cv_customer C
                                    JOIN cv_inv I ON I.customer_id = C.customer_id
                                    JOIN cv_inv_item II ON II.inv_id = I.inv_id
                                    JOIN cv_inv_product IP ON IP.inv_prod_id = II.inv_product_id
                                    WHERE IP.inv_prod_id IN (57, 142, 147, 148, 149, 150, 151, 115, 248, 249, 257, 259)
                                        AND C.deleted = '0'
                                        AND I.deleted = '0'
                                        AND II.deleted = '0'
                                        AND IP.is_deleted = '0'
                                        AND I.inv_total > 0
                                        AND II.sub_total > 0
                                        AND C.customer_id = '{0}'
                                    ORDER BY I.inv_date ASC LIMIT 1", ci.Id);

                using (IDataReader result = access.Query())
                {
                    List<ProductLicense> products = new List<ProductLicense>();
                    while (result.Read())
                    {
                        ProductLicense product = new ProductLicense();
                        product.CustomerId = result.GetValueOrDefault<int>("customer_id", 0);
                        product.Product = "24-7";
                        product.License = "";
                        product.IsLicensed = true;
                        product.IsTrial = false;
                        // MaxValue marks a licence with no expiry. License stays an empty string
                        // because no key is attached to this product.
                        product.ExpireDate = DateTime.MaxValue;

                        products.Add(product);
                    }

                    result.Close();

                    return products.ToArray();
                }
            }
        }
    }
}
