// Data model of the SAP Gateway stand-in: a small sales scenario with its own data (db/data).
namespace gw;

@sap.label: 'Customer'
entity Customers {
  key Customer : String(10) @sap.label: 'Customer';
      Name     : String(40) @sap.label: 'Name';
      City     : String(40) @sap.label: 'City';
      Country  : String(3)  @sap.label: 'Country';
}

@sap.label: 'Product'
entity Products {
  key Product   : String(10)    @sap.label: 'Product';
      Name      : String(40)    @sap.label: 'Product Name';
      Category  : String(20)    @sap.label: 'Category';
      Price     : Decimal(13, 2) @sap.label: 'Price';
      Currency  : String(3)     @sap.label: 'Currency';
      ValidFrom : Date          @sap.label: 'Valid From'  @sap.display.format: 'Date';
      Stock     : Integer       @sap.label: 'Stock';
}

@sap.label: 'Sales Order Header'
entity SalesOrders {
  key SalesOrder    : String(10)     @sap.label: 'Sales Order';
      Customer      : String(10)     @sap.label: 'Customer';
      OrderDate     : Date           @sap.label: 'Order Date'  @sap.display.format: 'Date';
      NetAmount     : Decimal(15, 2) @sap.label: 'Net Amount'  @sap.quickinfo: 'Net value of the order in document currency';
      Currency      : String(3)      @sap.label: 'Currency';
      Status        : String(1)      @sap.label: 'Status';
      Note          : String(80)     @sap.label: 'Note';
      LastChangedAt : Timestamp      @sap.label: 'Last Changed'  @cds.on.insert: $now  @cds.on.update: $now  @odata.etag;
      to_Item       : Composition of many SalesOrderItems on to_Item.SalesOrder = SalesOrder;
      to_Customer   : Association to one Customers on to_Customer.Customer = Customer;
}

@sap.label: 'Sales Order Item'
entity SalesOrderItems {
  key SalesOrder : String(10)     @sap.label: 'Sales Order';
  key Item       : String(6)      @sap.label: 'Item';
      Product    : String(10)     @sap.label: 'Product';
      Quantity   : Decimal(13, 3) @sap.label: 'Quantity';
      NetPrice   : Decimal(13, 2) @sap.label: 'Net Price';
}

entity Documents {
  key DocId     : String(10)  @sap.label: 'Document';
      FileName  : String(100) @sap.label: 'File Name';
      MediaType : String(100) @sap.label: 'Media Type'  @Core.IsMediaType;
      content   : LargeBinary @Core.MediaType: MediaType  @Core.ContentDisposition.Filename: FileName;
}

// The format settings of each logon user, as the user profile service of the Gateway hands them out
entity UserProfileProperties {
  key user  : String(12);
  key id    : String(30);
      value : String(40);
}
