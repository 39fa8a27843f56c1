// Stand-in for the report server that cashreport reports to: a socket.io 4 server that keeps its
// records in memory, answers each event with one string on check_response to the sender, and
// prints each change of its records as one line.
const { Server } = require("socket.io");

const customers = new Map();
const vaults = new Map();
const httpServer = require("http").createServer();
const io = new Server(httpServer);

io.on("connection", (socket) => {
  const answer = (text) => socket.emit("check_response", text);

  socket.on("check_and_insert_records", (json) => {
    const c = JSON.parse(json);
    const key = [c.customerCode, c.companyCode, c.pcNumber, c.prg_id].join("|");
    if (customers.has(key)) return answer("exists");
    customers.set(key, c);
    console.log(`customer ${key}: ${c.customerName} / ${c.companyName} on ${c.pcName}`);
    answer("inserted");
  });

  socket.on("check_cash", (json) => {
    const v = JSON.parse(json);
    if (vaults.has(v.record_id)) return answer("exists");
    vaults.set(v.record_id, { ...v, fields: {} });
    console.log(`vault ${v.record_id}: ${v.vaultCode} ${v.vaultName}`);
    answer("inserted");
  });

  socket.on("send_cash_rep", (json) => {
    const rep = JSON.parse(json);
    const vault = vaults.get(rep.record_id);
    if (!vault) return answer("unknown record");
    for (const f of rep.fd) vault.fields[f.Key] = { Value: f.Value, Name: f.Name };
    console.log(`vault ${rep.record_id} figures: ` + rep.fd.map((f) => `${f.Key} ${f.Name}=${f.Value}`).join(", "));
    answer(`updated ${rep.fd.length}`);
  });
});

httpServer.listen(Number(process.env.PORT || 3000), "127.0.0.1");
