// Handlers of the SalesService of the SAP Gateway stand-in: number ranges, totals and the release action.
const cds = require('@sap/cds')

module.exports = class SalesService extends cds.ApplicationService {
  init() {
    const { SalesOrders, Documents } = this.entities

    this.before('CREATE', SalesOrders, async req => {
      const order = req.data
      if (!order.SalesOrder) order.SalesOrder = await nextNumber(SalesOrders, 'SalesOrder', '5')
      const items = order.to_Item || []
      items.forEach((item, i) => {
        item.SalesOrder = order.SalesOrder
        if (!item.Item) item.Item = String((i + 1) * 10).padStart(6, '0')
      })
      if (items.length) order.NetAmount = items.reduce((sum, i) => sum + Number(i.Quantity || 0) * Number(i.NetPrice || 0), 0).toFixed(2)
      if (!order.Status) order.Status = 'N'
    })
    this.after('CREATE', SalesOrders, (order, req) => {
      req.info({ code: 'ZGW/001', message: `Sales order ${order.SalesOrder} created`, target: 'SalesOrder' })
    })

    this.before('CREATE', Documents, async req => {
      if (!req.data.DocId) req.data.DocId = await nextNumber(Documents, 'DocId', 'D')
    })

    this.on('CustomerTotals', async req => {
      const { Customer } = req.data
      const [row] = await SELECT.from(SalesOrders).columns('count(1) as Orders', 'sum(NetAmount) as NetAmount').where({ Customer })
      if (!row.Orders) return req.error(404, `Customer ${Customer} has no sales orders`)
      return { Customer, Orders: row.Orders, NetAmount: row.NetAmount, Currency: 'EUR' }
    })

    this.on('ReleaseOrder', async req => {
      const { SalesOrder } = req.data
      const order = await SELECT.one.from(SalesOrders).where({ SalesOrder })
      if (!order) return req.error(404, `Sales order ${SalesOrder} does not exist`)
      if (order.Status === 'R') return req.error(409, `Sales order ${SalesOrder} is already released`)
      await UPDATE(SalesOrders).set({ Status: 'R' }).where({ SalesOrder })
      req.info({ code: 'ZGW/002', message: `Sales order ${SalesOrder} released`, target: 'SalesOrder' })
      return SELECT.one.from(SalesOrders).where({ SalesOrder })
    })

    return super.init()
  }
}

// Next free number of a key with a one-letter prefix and nine digits, as a Gateway number range would give it
async function nextNumber(entity, key, prefix) {
  const { max } = await SELECT.one.from(entity).columns(`max(${key}) as max`).where({ [key]: { like: prefix + '%' } })
  return prefix + String(Number((max || prefix + '0').slice(1)) + 1).padStart(9, '0')
}
