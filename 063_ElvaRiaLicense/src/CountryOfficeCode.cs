namespace ElvaRia.License
{
    /// <summary>
    /// The ElvaRia country office of a customer; the numbers are the office_id values of cv_customer.
    /// </summary>
    public enum CountryOfficeCode
    {
        AU = 1,
        UK = 2,
        NZ = 3,
        CA = 4
    }
}
