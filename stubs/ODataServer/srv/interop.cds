// The user profile service of the SAP Gateway stand-in: the logon user's format settings.
using gw from '../db/schema';

@requires: 'authenticated-user'
@protocol: [
  { kind: 'odata-v4', path: '/sap/opu/odata4/ui2/interop' },
  { kind: 'odata-v2', path: '/sap/opu/odata/ui2/interop' }
]
service InteropService {
  @readonly entity UserProfileProperties as select from gw.UserProfileProperties { key id, value } where user = $user;
}
