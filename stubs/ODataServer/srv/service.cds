// The OData services of the SAP Gateway stand-in: each one served as OData V4 and, through the V2 adapter, as V2.
using gw from '../db/schema';

@protocol: [
  { kind: 'odata-v4', path: '/sap/opu/odata4/sap/zgw_sales/0001' },
  { kind: 'odata-v2', path: '/sap/opu/odata/sap/ZGW_SALES_SRV' }
]
service SalesService {
  entity Customers       as projection on gw.Customers;
  entity Products        as projection on gw.Products;
  entity SalesOrders     as projection on gw.SalesOrders;
  entity SalesOrderItems as projection on gw.SalesOrderItems;
  entity Documents       as projection on gw.Documents;

  type Totals { Customer : String(10); Orders : Integer; NetAmount : Decimal(15, 2); Currency : String(3); }
  function CustomerTotals(Customer : String(10)) returns Totals;
  action ReleaseOrder(SalesOrder : String(10)) returns SalesOrders;
}
