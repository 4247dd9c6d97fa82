/*
 * Buffers incoming connection data and, once a message is complete, passes part of a GET request
 * on; starting always stops any earlier run first, and stopping waits in 20-unit steps until
 * disconnected.
 */
using nsoftware.IPWorksBLE;

namespace nsoftware.IPWorksBLE.Cryptography{
internal sealed class HttpGetListener:ConnectionOwner{
     public void H(bool enabled) {
bvn=enabled;
}
 public bool GetUseMasterThread(){return bvn;}
     public void H(string localHost,int port ) {
// Stops any earlier run before the state is reset and reading is switched back on.
this.GetNtlmLog();
ResetState();
if(!DataUtil.hZ(localHost))SetLocalHost(localHost);
S(true);
this.Qg(true);
SetReadEnabled(true);
}
     public void GetNtlmLog() {
bvn=false;
SetReadEnabled(false);
ProcessConnection(false,false);
while(!IsDisconnected()) {
F.Qg();
WaitForTimeout(20);
}
this.Qg(false);
}
     protected internal override void nh(string remoteId,byte[]data,bool isComplete) {
if(bvn&&data.Length!=0) {
bvo.l(data);
if(!isComplete)return;
if(bvo.Ou("GET ")) {
if(bvo.f()>5&&
bvo.FF(" ",5)>=0) {
bvo.FP(4,bvo.Ol(" "));
F.N(remoteId,bvo.N());
} else {
return;
}
}
bvo.r();
}
}
     protected internal override bool QZ() {
return true;
}
     protected internal override void Z(string host,int port,bool[] accept) {
// Every incoming connection is accepted.
accept[0]=true;
}
}
}
