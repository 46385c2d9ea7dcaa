namespace ElvaRia.MediaStore.Components
{
	public interface IMediaStoreCustomerInfoManager
	{
		CustomerInfo GetCustomerInfo();
	}
}
